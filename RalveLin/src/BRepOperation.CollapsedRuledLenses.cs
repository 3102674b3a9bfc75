/*
 * Runs two repair passes over a shell's faces, each with a tolerance derived from the shell's
 * extent. The first pass handles ruled faces whose outline is two curve rails plus two curveless
 * edges, with rail ends meeting at both ends. When a rail strays from the neighbouring support
 * face, it rebuilds the rail as a SurfaceCurve on that support and rebuilds the ruled surface from
 * the new rails. It then clears cached data and measures the rails again. The second pass merges a
 * tiny chord and an adjacent edge into one edge on a conical face and on its Coons transition
 * neighbour. In both passes the shared ruled face is rewired, and replacements are built and
 * checked before any topology changes.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.Curve2D;

namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
		/// <summary>
		/// Returns true when every face was skipped or rebound. It returns false at the first face
		/// that cannot be measured or rebuilt, and faces rebound before that stay changed.
		/// maximumBeforeResidual collects residuals from every measured rail, including rails that
		/// were then left alone.
		/// </summary>
		internal static bool IxviToTryRebindCollapsedRuledLensesToFinalSupports(
			Shell shell,
			Action<string>? trace,
			out int reboundFaceCount,
			out double maximumBeforeResidual,
			out double maximumAfterResidual)
		{
			// The out values are set before the null check, so a null shell reports zeros.
			reboundFaceCount = 0;
			maximumBeforeResidual = 0.0;
			maximumAfterResidual = 0.0;
			if (shell?.Faces is null)
			{ return false; }
			// The scale is never below 1, and a failure to get the extent keeps it at 1. For
			// example, an extent size of 500 gives a tolerance of max(5·eps, 5e-7).
			double drawScale = 1.0;
			try
			{
				var bounds = shell.GetExtent(0.0);
				double size = bounds.Size;
				if (double.IsFinite(size))
				{ drawScale = Math.Max(drawScale, size); }
			}
			catch
			{ }
			var tolerance = Math.Max(Precision.eps * 5.0, drawScale * 1.0e-9);
			foreach (Face face in shell.Faces)
			{
				// Only ruled faces with exactly four outline edges are candidates.
				if (face?.Surface is not RuledSurface ruled)
				{ continue; }
				Edge[] outline = face.OutlineEdges;
				if (outline is null || outline.Length != 4)
				{ continue; }
				var curveRails = new List<Edge>(2);
				int missingRails = 0;
				for (int i = 0; i < outline.Length; i++)
				{
					Edge edge = outline[i];
					// A null edge also counts as a missing rail.
					if (edge?.Curve3D is null)
					{ ++missingRails; }
					else
					{ curveRails.Add(edge); }
				}
				// The face needs exactly two rails with curves and two degenerate sides without
				// curves.
				if (curveRails.Count != 2 || missingRails != 2)
				{ continue; }
				Edge firstRail = curveRails[0];
				Edge secondRail = curveRails[1];
				double sameOrder;
				double crossOrder;
				try
				{
					// `|` is the point distance. The rails form a lens when their ends coincide
					// within 4·tolerance, either start-to-start and end-to-end, or crossed.
					sameOrder = Math.Max(
						firstRail.Curve3D.StartPoint | secondRail.Curve3D.StartPoint,
						firstRail.Curve3D.EndPoint | secondRail.Curve3D.EndPoint);
					crossOrder = Math.Max(
						firstRail.Curve3D.StartPoint | secondRail.Curve3D.EndPoint,
						firstRail.Curve3D.EndPoint | secondRail.Curve3D.StartPoint);
				}
				catch
				{ return false; }
				if (Math.Min(sameOrder, crossOrder) > tolerance * 4.0)
				{ continue; }

				var supports = new Face[2];
				for (int rail = 0; rail < 2; ++rail)
				{
					Edge edge = curveRails[rail];
					// The support is the face on the other side of the rail. If the edge does not
					// bind this face on either side, the support is null and the pass aborts.
					supports[rail] = ReferenceEquals(edge.PrimaryFace, face)
						? edge.SecondaryFace
						: ReferenceEquals(edge.SecondaryFace, face) ? edge.PrimaryFace : null;
					if (supports[rail]?.Surface is null)
					{ return false; }
				}
				var beforeResiduals = new double[2];
				bool needsRebind = false;
				for (int rail = 0; rail < 2; ++rail)
				{
					if (!IxviToTryMeasureBoundaryCurveSample(
						curveRails[rail],
						supports[rail],
						curveRails[rail].Curve3D,
						out beforeResiduals[rail]))
					{ return false; }
					maximumBeforeResidual = Math.Max(maximumBeforeResidual, beforeResiduals[rail]);
					if (beforeResiduals[rail] > tolerance)
					{ needsRebind = true; }
				}
				// A face is left unchanged when both rails are already within tolerance of their
				// supports.
				if (!needsRebind)
				{ continue; }

				// Construct replacements before touching the face.
				var replacementRails = new ICurve[2];
				for (int rail = 0; rail < 2; ++rail)
				{
					Edge edge = curveRails[rail];
					Face support = supports[rail];
					Curve2D.ICurve2D parameterCurve;
					try
					{
						// The clone keeps the new SurfaceCurve from sharing the edge's stored 2D
						// curve object.
						parameterCurve = edge.Curve2D(support)?.Clone();
					}
					catch
					{ return false; }
					if (parameterCurve is null)
					{ return false; }
					ICurve rebound;
					try
					{
						rebound = new SurfaceCurve(support.Surface, parameterCurve);
						// The SurfaceCurve follows the 2D curve's direction on the support.
						// Reversing it when the edge runs backward there restores the edge's own
						// direction.
						if (!edge.Forward(support))
						{ rebound.Reverse(); }
					}
					catch
					{ return false; }
					// The helper hands back a normalized replacement and a trim value. A
					// replacement is rejected when the trim exceeds 4·tolerance or when its
					// residual on the support exceeds tolerance.
					if (!IxviToTryMeasureBoundaryCurveAgainstCurve(
						            rebound, edge.Curve3D, out replacementRails[rail], out double railTrim)
						|| railTrim > tolerance * 4.0)
					{ return false; }
					double afterResidual;
					if (!IxviToTryMeasureBoundaryCurveSample(
						edge, support, replacementRails[rail], out afterResidual)
						|| afterResidual > tolerance)
					{ return false; }
				}

				// Decides which rail matches which generator of the ruled surface, trying each
				// generator in both orientations. For example, straight=1e-6 and crossed=0.3 give
				// firstTarget=0, so rail 0 is matched with FirstCurve.
				double straight =
					Math.Min(
						CurveResidual(firstRail.Curve3D, ruled.FirstCurve, false),
						CurveResidual(firstRail.Curve3D, ruled.FirstCurve, true))
					+ Math.Min(
						CurveResidual(secondRail.Curve3D, ruled.SecondCurve, false),
						CurveResidual(secondRail.Curve3D, ruled.SecondCurve, true));
				double crossed =
					Math.Min(
						CurveResidual(firstRail.Curve3D, ruled.SecondCurve, false),
						CurveResidual(firstRail.Curve3D, ruled.SecondCurve, true))
					+ Math.Min(
						CurveResidual(secondRail.Curve3D, ruled.FirstCurve, false),
						CurveResidual(secondRail.Curve3D, ruled.FirstCurve, true));
				// An infinite value means CurveResidual could not sample a curve.
				if (!double.IsFinite(straight) || !double.IsFinite(crossed))
				{ return false; }
				int firstTarget = straight <= crossed ? 0 : 1;
				int secondTarget = 1 - firstTarget;
				var firstResult = ruled.FirstCurve;
				var secondResult = ruled.SecondCurve;
				double firstRailTrim;
				double secondRailTrim;
				// The replacement rails are fitted to the generators they match, and the fitted
				// curves become the new ruled surface's generators.
				if (!IxviToTryMeasureBoundaryCurveAgainstCurve(
						replacementRails[firstTarget],
						firstResult,
						out ICurve firstNormalized,
						out firstRailTrim)
					|| !IxviToTryMeasureBoundaryCurveAgainstCurve(
						replacementRails[secondTarget],
						secondResult,
						out ICurve secondNormalized,
						out secondRailTrim)
					|| firstRailTrim > tolerance * 4.0
					|| secondRailTrim > tolerance * 4.0)
				{ return false; }
				// Topology and geometry changes begin here, after every replacement has passed its
				// checks.
				var repairedRuled = new RuledSurface(firstNormalized, secondNormalized);
				firstRail.Curve3D = replacementRails[0];
				secondRail.Curve3D = replacementRails[1];
				face.Surface = repairedRuled;

				// The set prevents a face from being invalidated twice when the two supports are
				// the same face.
				var invalidatedFaces = new HashSet<Face>();
				invalidatedFaces.Add(face);
				invalidatedFaces.Add(supports[0]);
				invalidatedFaces.Add(supports[1]);
				foreach (Face invalidated in invalidatedFaces)
				{
					// Cached vertices, memory and area are cleared so that later measurements use
					// the new surface and curves.
					invalidated.ClearVertices();
					invalidated.FreeCachedMemory();
					invalidated.ForceAreaRecalc();
				}
				// Each rail is checked against both its support and the lens face. A rejection
				// here returns false with the face already rewritten.
				for (int rail = 0; rail < 2; ++rail)
				{
					Edge edge = curveRails[rail];
					if (!IxviToTryMeasureBoundaryCurveSample(
							edge,
							supports[rail],
							edge.Curve3D,
							out double supportResidual)
						|| !IxviToTryMeasureBoundaryCurveSample(
							edge,
							face,
							edge.Curve3D,
							out double lensResidual))
					{ return false; }
					double residual = Math.Max(supportResidual, lensResidual);
					maximumAfterResidual = Math.Max(maximumAfterResidual, residual);
					if (residual > tolerance)
					{
						trace?.Invoke(
							"final collapsed ruled-lens residual rejected face="
							+ face.GetHashCode()
							+ " rail=" + rail
							+ " support=" + supportResidual.ToString("G17")
							+ " lens=" + lensResidual.ToString("G17"));
						return false;
					}
				}
				++reboundFaceCount;
				trace?.Invoke(
					"final collapsed ruled-lens rebound face=" + face.GetHashCode()
					+ " supports=" + supports[0].Surface.GetType().Name + "/"
					+ supports[1].Surface.GetType().Name
					+ " before=" + beforeResiduals[0].ToString("G17") + "/"
					+ beforeResiduals[1].ToString("G17"));
			}
			return true;

			// Takes 33 evenly spaced samples at parameters 0, 1/32, …, 1 and returns the largest
			// point distance. It returns infinity for a null curve or when sampling throws.
			static double CurveResidual(ICurve first, ICurve second, bool reverseSecond)
			{
				if (first is null || second is null)
				{ return double.PositiveInfinity; }
				double maximum = 0.0;
				try
				{
					for (int step = 0; step <= 32; ++step)
					{
						double parameter = step / 32.0;
						GeoPoint onFirst = first.PointAt(parameter);
						GeoPoint onSecond = second.PointAt(reverseSecond ? 1.0 - parameter : parameter);
						maximum = Math.Max(maximum, onFirst | onSecond);
					}
				}
				catch
				{ return double.PositiveInfinity; }
				return maximum;
			}
		}

		/// <summary>
		/// Returns false only when the shell has no faces, or when a boundary replacement fails
		/// after changes have started. Otherwise it returns true with repairedCount set to the
		/// number of merges.
		/// </summary>
		private static bool IxviToTryRemoveGeneratedConicalBoundaryDetours(
			Shell shell,
			Action<string>? trace,
			out int repairedCount)
		{
			repairedCount = 0;
			if (shell?.Faces is null)
			{ return false; }
			double drawScale = 1.0;
			try
			{
				var bounds = shell.GetExtent(0.0);
				double size = bounds.Size;
				if (double.IsFinite(size))
				{
					drawScale = Math.Max(drawScale, size);
				}
			}
			catch
			{ }
			// The tolerance is passed by ref to the helpers, so any change a helper makes carries
			// into the later checks for every face.
			var tolerance = new GeometricTolerance
			{
				geometricTolerance = Math.Max(Precision.eps * 5.0, drawScale * 1.0e-9)
			};
			// Sets the upper limit for a chord's length. For example, a size of 1000 gives
			// max(200·eps, 2e-6).
			double maxChord = Math.Max(
				Precision.eps * 200.0,
				drawScale * 2.0e-9);
			// The snapshot keeps the boundary replacements made in this loop from disturbing the
			// enumeration.
			var faces = shell.Faces.ToArray<Face>();
			foreach (Face conical in faces)
			{
				if (conical?.Surface is not ConicalSurface)
				{ continue; }
				Edge[] conicalOutline = conical.OutlineEdges;
				if (conicalOutline is null || conicalOutline.Length < 4)
				{ continue; }
				for (int i = 0; i < conicalOutline.Length; ++i)
				{
					Edge chord = conicalOutline[i];
					// A chord must be a SurfaceCurve with two vertices, and its length must lie in
					// (eps, maxChord].
					if (chord?.Curve3D is not SurfaceCurve
						|| chord.Vertex1 is null
						|| chord.Vertex2 is null)
					{ continue; }
					double chordLength = chord.Vertex1.Position
						| chord.Vertex2.Position;
					if (!double.IsFinite(chordLength)
						|| chordLength <= Precision.eps
						|| chordLength > maxChord)
					{ continue; }
					Face transition = chord.OtherFace(conical);
					if (transition?.Surface is not CoonsBoundarySurface)
					{ continue; }

					// The neighbour indices wrap around the outline. With 5 edges and i=0, the
					// previous edge is index 4.
					int previousIndex = (i + conicalOutline.Length - 1)
						% conicalOutline.Length;
					int nextIndex = (i + 1) % conicalOutline.Length;
					Edge straightRail = null;
					Edge[] conicalReplacement = null;
					// The next edge is tried first. The replacement array keeps outline order, so
					// its first entry precedes its second.
					if (conicalOutline[nextIndex]?.Curve3D is Line)
					{
						straightRail = conicalOutline[nextIndex];
						conicalReplacement = new[] { chord, straightRail };
					}
					else if (conicalOutline[previousIndex]?.Curve3D is Line)
					{
						straightRail = conicalOutline[previousIndex];
						conicalReplacement = new[] { straightRail, chord };
					}
					if (straightRail is null || conicalReplacement is null)
					{ continue; }
					Face ruledFace = straightRail.OtherFace(conical);
					// The straight rail must border a ruled face, and the conical and ruled faces
					// must use it in opposite directions.
					if (ruledFace?.Surface is not RuledSurface
						|| straightRail.Forward(conical)
							== straightRail.Forward(ruledFace))
					{ continue; }

					Edge[] transitionOutline = transition.OutlineEdges;
					// The chord must also appear in the transition face's outline.
					int generatedChordIndex =
						Array.IndexOf<Edge>(transitionOutline, chord);
					if (generatedChordIndex < 0)
					{ continue; }
					Edge currentStraight = null;
					Edge[] transitionReplacement = null;
					int transitionPreviousIndex =
						(generatedChordIndex + transitionOutline.Length - 1)
						% transitionOutline.Length;
					int transitionNextIndex =
						(generatedChordIndex + 1) % transitionOutline.Length;
					// Looks on the transition face for the chord's neighbour that borders the same
					// ruled face, keeping outline order in the pair.
					if (transitionOutline[transitionPreviousIndex]?.OtherFace(
						transition) == ruledFace)
					{
						currentStraight = transitionOutline[transitionPreviousIndex];
						transitionReplacement =
							new[] { currentStraight, chord };
					}
					else if (transitionOutline[transitionNextIndex]?.OtherFace(
						transition) == ruledFace)
					{
						currentStraight = transitionOutline[transitionNextIndex];
						transitionReplacement =
							new[] { chord, currentStraight };
					}
					if (currentStraight?.Curve3D is null
						|| transitionReplacement is null
						|| currentStraight.Forward(transition)
							== currentStraight.Forward(ruledFace))
					{ continue; }
					ICurve2D oldChord = transitionReplacement[0]
						.Curve2D(transition)?.Clone();
					ICurve2D newChord = transitionReplacement[1]
						.Curve2D(transition)?.Clone();
					// On the transition, both edges must be 2D lines that meet end-to-start within
					// 10·eps, so they can merge into one line.
					if (oldChord is not Line2D
						|| newChord is not Line2D
						|| (oldChord.EndPoint | newChord.StartPoint)
							> Precision.eps * 10.0)
					{ continue; }
					var repaired = new Line2D(
						oldChord.StartPoint,
						newChord.EndPoint);
					if (!IxviToTryMeasureBoundaryParameterDrift(
						transition,
						oldChord,
						newChord,
						repaired,
						out double preTransferParameterDrift,
						ref tolerance))
					{ continue; }
					ICurve repairedCurve3D;
					try
					{
						// Lifts the merged 2D line onto the transition surface to get the new
						// shared edge's 3D curve.
						repairedCurve3D = transition.Surface.Make3dCurve(
							repaired.Clone());
					}
					catch
					{ repairedCurve3D = null; }
					// The lifted curve must lie on the ruled face and must have a parameter curve
					// there.
					if (repairedCurve3D is null
						|| !IxviToTryMeasureCandidateContainment(
							repairedCurve3D,
							ruledFace,
							out double preCilipParameterDrift,
							ref tolerance)
						|| !IxviToTryMakeFaceParameterCurve(
							ruledFace,
							repairedCurve3D,
							out ICurve2D repairedOnRuled,
							ref tolerance))
					{ continue; }
					// The merged chains run from the first edge's start to the second edge's end,
					// as seen from each face. Their end vertices must be distinct, and the lifted
					// curve must reach them within tolerance.
					Vertex repairedStart =
						transitionReplacement[0].StartVertex(transition);
					Vertex repairedEnd =
						transitionReplacement[1].EndVertex(transition);
					Vertex conicalStart =
						conicalReplacement[0].StartVertex(conical);
					Vertex conicalEnd =
						conicalReplacement[1].EndVertex(conical);
					if (repairedStart is null
						|| repairedEnd is null
						|| conicalStart is null
						|| conicalEnd is null
						|| ReferenceEquals(repairedStart, repairedEnd)
						|| ReferenceEquals(conicalStart, conicalEnd)
						|| (repairedCurve3D.StartPoint
							| repairedStart.Position)
							> tolerance.geometricTolerance
						|| (repairedCurve3D.EndPoint
							| repairedEnd.Position)
							> tolerance.geometricTolerance)
					{ continue; }

					// Construct every replacement before the first topology
					// mutation. A failed validation leaves this original
					// transition and ruled faces untouched.
					Line replacementLine = Line.Construct();
					// A straight line between the conical chain's end vertices replaces the chord
					// and the rail. It must lie on both the conical face and the ruled face.
					replacementLine.SetTwoPoints(
						conicalStart.Position,
						conicalEnd.Position);
					double newConicalAreaError;
					double newRuledAreaError;
					if (!IxviToTryMeasureCandidateContainment(
							replacementLine,
							conical,
							out newConicalAreaError,
							ref tolerance)
						|| !IxviToTryMeasureCandidateContainment(
							replacementLine,
							ruledFace,
							out newRuledAreaError,
							ref tolerance)
						|| !IxviToTryMakeFaceParameterCurve(
							conical,
							replacementLine,
							out ICurve2D newChordOnConical,
							ref tolerance)
						|| !IxviToTryMakeFaceParameterCurve(
							ruledFace,
							replacementLine,
							out ICurve2D newChordOnRuled,
							ref tolerance))
					{ continue; }

					// The new edge runs forward on the transition face. Its ruled-face parameter
					// curve is reversed and marked not forward, giving the opposite use that the
					// earlier checks required.
					var rebuiltTransition = new Edge(
						repairedCurve3D,
						repairedStart,
						repairedEnd);
					rebuiltTransition.SetPrimary(
						transition,
						repaired.Clone(),
						true);
					repairedOnRuled.Reverse();
					rebuiltTransition.SetSecondary(
						ruledFace,
						repairedOnRuled,
						false);
					// Builds the conical-side edge the same way, with the ruled-face copy
					// reversed.
					var rebuiltConical = new Edge(
						(ICurve)replacementLine,
						conicalStart,
						conicalEnd);
					rebuiltConical.SetPrimary(
						conical,
						newChordOnConical,
						true);
					newChordOnRuled.Reverse();
					rebuiltConical.SetSecondary(
						ruledFace,
						newChordOnRuled,
						false);

					// Each face has its old edges swapped for the new ones. A failure here returns
					// false, and any swaps already made stay in place.
					if (!transition.IxviToReplaceBoundaryEdgeChain(
							transitionReplacement,
							rebuiltTransition)
						|| !ruledFace.IxviToReplaceBoundaryEdgeReference(
							currentStraight,
							rebuiltTransition)
						|| !conical.IxviToReplaceBoundaryEdgeChain(
							conicalReplacement,
							rebuiltConical)
						|| !ruledFace.IxviToReplaceBoundaryEdgeReference(
							straightRail,
							rebuiltConical))
					{ return false; }
					// The old edges are disconnected only after all four swaps succeed. The chord
					// is shared by the conical face and the transition face, so it is dropped
					// once.
					currentStraight.Disconnect();
					chord.Disconnect();
					straightRail.Disconnect();
					++repairedCount;
					trace?.Invoke(
						"final generated conical boundary detour removed chord="
						+ chordLength.ToString("G17")
						+ " chain="
						+ preTransferParameterDrift.ToString("G17")
						+ " transition/line="
						+ preCilipParameterDrift.ToString("G17")
						+ "/"
						+ Math.Max(
							newConicalAreaError,
							newRuledAreaError).ToString("G17"));
					// After a merge the outline array is out of date, so at most one repair is
					// made per conical face in each pass.
					break;
				}
			}
			return true;
		}
	}
}
