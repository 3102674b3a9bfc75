/*
 * Trims support faces during a union by one junction rail, and builds cut shapes for support
 * faces. TrimSupportFaceByRailPatch gets the rail's pcurve on the support and places its endpoints
 * on the replacement outline with FindOutlinePosition. It builds two candidate faces, picks one,
 * and commits the outline edge that closes where the rail lay. That edge takes the rail's place in
 * the owning face and is recorded in knownIntersections. TryBuildCutForSurfaceFace adds a cut
 * shape to cutsByFace, bounded by a selected edge and a tangent rail or point, unless a
 * replacement face is already recorded. Per-call data travels in context structs passed by ref.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;


namespace RalveLin
{
	public partial class BRepOperation: OctTree<BRepItem>
	{
		private sealed partial class CompleteBRepUnion
		{
			/// <summary>
			/// Trims the current replacement of a support face by one junction rail.
			/// The rail pcurve cuts the replacement outline and one of the two sides is kept.
			/// </summary>
			internal bool TrimSupportFaceByRailPatch(Face sourceSupport, Face currentReplacement, Edge junctionRail, out Face trimmedReplacement, IReadOnlyList<Edge> railsWhichMustRemain = null)
			{
				// The context is passed by ref to every helper below. railCurve and outline are
				// filled in later, before FindOutlinePosition reads context.outline.
				RailTrimContext context = default;
				context.currentReplacement = currentReplacement;
				context.sourceSupport = sourceSupport;
				context.railsWhichMustRemain = railsWhichMustRemain;
				context.junctionRail = junctionRail;
				LogStage("single support rail trim started surface=" + (sourceSupport?.Surface?.GetType().Name ?? "null"));
				// Set first so that each early false return, up to the candidate choice, leaves
				// the out parameter null.
				trimmedReplacement = null;
				if (sourceSupport?.Surface == null || currentReplacement?.Surface == null || junctionRail?.Curve3D == null || currentReplacement.Area?.Outline == null)
				{
					return false;
				}
				if (!ValidRail(junctionRail))
				{
					trace?.Invoke("direct support trim rejected invalid rail=" + junctionRail.GetHashCode());
					return false;
				}

				// The pcurve comes from the first source that gives one: the edge's registered
				// pcurve on the source support, then the SurfaceCurve's own pcurve, then a
				// projection. The clone means the periodic adjustment below works on a copy, not
				// on the edge's stored pcurve.
				ICurve2D supportRailCurve = junctionRail.Curve2D(sourceSupport)?.Clone();
				if (supportRailCurve == null && junctionRail.Curve3D is SurfaceCurve directSurfaceRail)
				{
					directSurfaceRail.TryGetPCurveOnSurface(sourceSupport.Surface, sourceSupport.Domain, out supportRailCurve);
				}

				// Fresh tangent rails, repaired rails and edges shared by several neighbours are not always registered
				// against the current source Face.  If their support pcurve is missing, project in parameter space.
				if (supportRailCurve == null)
				{
					supportRailCurve = sourceSupport.Surface.GetProjectedCurve(junctionRail.Curve3D, endpointTolerance);
				}
				if (supportRailCurve == null)
				{
					trace?.Invoke("direct curved junction rail projection failed");
					return false;
				}
				LogStage("single support rail pcurve resolved");

				context.railCurve = supportRailCurve;
				context.outline = currentReplacement.Area.Outline;
				try
				{
					// Moves the pcurve into the period range of the replacement's extent. Any
					// exception is ignored and the unshifted pcurve is kept.
					SurfaceHelper.AdjustPeriodic(currentReplacement.Surface, currentReplacement.Area.GetExtent(), supportRailCurve);
				}
				catch
				{
				}
				// These 3D endpoints are the distance targets for the outline search. The pcurve
				// endpoints only seed the per-segment projection.
				GeoPoint railStart = junctionRail.Curve3D.StartPoint;
				GeoPoint railEnd = junctionRail.Curve3D.EndPoint;

				// SurfaceOutline ICurve2D parameters are global segment positions, not local arc-length parameters.
				// Project final rail endpoints onto the actual replacement outline instead of using the parameter directly.
				bool foundStart = FindOutlinePosition(
					supportRailCurve.StartPoint,
					railStart,
					out double outlineStart,
					out double outlineStartGap,
					ref context);
				// Both endpoints must lie within 20 times endpointTolerance of the outline. On
				// failure the gaps are traced, and a gap of double.MaxValue means no segment gave
				// a finite position.
				bool foundEnd = FindOutlinePosition(
					supportRailCurve.EndPoint,
					railEnd,
					out double outlineEnd,
					out double outlineEndGap,
					ref context);

				LogStage("single support rail outline endpoints resolved=" + foundStart.ToString() + "/" + foundEnd.ToString());
				if (!foundStart || !foundEnd)
				{
					trace?.Invoke("direct curved junction endpoints not on replacement found=" + foundStart.ToString() + "/" + foundEnd.ToString() + " gaps=" + outlineStartGap.ToString("G17") + "/" + outlineEndGap.ToString("G17") + " support=" + sourceSupport.GetHashCode() + " surface=" + sourceSupport.Surface.GetType().Name + " rail=" + BRepOperation.DescribePoint(railStart) + "->" + BRepOperation.DescribePoint(railEnd) + " replacementExtent=" + currentReplacement.GetExtent(0.0));
					return false;
				}
				trace?.Invoke("dcj rail=" + junctionRail.GetHashCode() + " len=" + junctionRail.Curve3D.Length.ToString("G17"));
				trace?.Invoke("dcj rail=" + junctionRail.GetHashCode() + " p0=" + BRepOperation.DescribePoint(railStart));
				trace?.Invoke("dcj rail=" + junctionRail.GetHashCode() + " p1=" + BRepOperation.DescribePoint(railEnd));
				trace?.Invoke("dcj rail=" + junctionRail.GetHashCode() + " outline=" + outlineStart.ToString("F6") + "," + outlineEnd.ToString("F6"));

				// Finds the face on the far side of the rail from the support. With distributed
				// patches and a known pair, the pair's second face is used. Otherwise the owner is
				// the one rail face that is not on the support surface, or null if both or neither
				// are. If the rail has a known pair, that pair's first non-support face overrides
				// this.
				Face primaryOwner = junctionRail.PrimaryFace;
				Face secondaryOwner = junctionRail.SecondaryFace;
				Face physicalOwner = null;
				bool needDistributedTangent = knownIntersections.TryGetValue(junctionRail, out Tuple<Face, Face> pairObject);
				if (allowDistributedJunctionPatches && needDistributedTangent && pairObject?.Item2 != null)
				{
					physicalOwner = pairObject.Item2;
				}
				else
				{
					bool primaryOnSupport = IsSameSurfaceFaceForCut(primaryOwner, ref context);
					bool secondaryOnSupport = IsSameSurfaceFaceForCut(secondaryOwner, ref context);
					if (primaryOnSupport && !secondaryOnSupport)
					{
						physicalOwner = secondaryOwner;
					}
					else if (secondaryOnSupport && !primaryOnSupport)
					{
						physicalOwner = primaryOwner;
					}
					if (needDistributedTangent)
					{
						if (!IsSameSurfaceFaceForCut(pairObject.Item1, ref context))
						{
							physicalOwner = pairObject.Item1;
						}
						else if (!IsSameSurfaceFaceForCut(pairObject.Item2, ref context))
						{
							physicalOwner = pairObject.Item2;
						}
					}
				}
				LogStage("single support rail owner resolved");
				trace?.Invoke("direct curved junction pre-face owner state rail=" + junctionRail.GetHashCode() + " source=" + sourceSupport.GetHashCode() + " current=" + currentReplacement.GetHashCode() + " primary=" + (primaryOwner?.GetHashCode().ToString() ?? "null") + " secondary=" + (secondaryOwner?.GetHashCode().ToString() ?? "null") + " physical=" + (physicalOwner?.GetHashCode().ToString() ?? "null"));
				// The owner must still hold the rail, because the commit below swaps the rail for
				// the closing edge inside this face.
				if (physicalOwner == null || !physicalOwner.AllEdges.Contains(junctionRail))
				{
					trace?.Invoke("direct curved junction calculation rail has no physical owner before face construction helper=" + junctionRail.GetHashCode());
					return false;
				}

				// A curve marked with this UserData entry flips the final area tie-break, so the
				// larger side is kept instead of the smaller.
				bool discardSmallerSideBranch = junctionRail.Curve3D is IGeoObject discardMarkedCurve && discardMarkedCurve.UserData.ContainsData("IxviTo.RoundEdges.DiscardSmallerSupportSide");
				CaptureRailIfRequested(junctionRail);
				BRepOperation.IxviToSetRailOrigin(junctionRail.Curve3D, "pending-terminal-calculation-rail");

				// Build both working-shape candidates. Neither rail endpoint is deleted or relocated.
				Face firstCandidate = BRepOperation.BuildCut(BRepOperation.BuildTrimParameter(outlineStart, outlineEnd, ref context), ref context);
				Face secondCandidate = BRepOperation.BuildCut(BRepOperation.BuildTrimParameter(outlineEnd, outlineStart, ref context), ref context);

				LogStage("single support rail candidates created");
				if (firstCandidate == null && secondCandidate == null)
				{
					trace?.Invoke("direct curved junction candidate construction failed parameters=" + outlineStart.ToString("G17") + "/" + outlineEnd.ToString("G17"));
					return false;
				}
				// The areas stay NaN when the containment test decides. The trace near the end
				// then shows NaN/NaN.
				double firstFaceAreaForCutOnly = double.NaN;
				double secondFaceAreaForCutOnly = double.NaN;

				// Keep the side containing the current replacement, decided by an explicit containment test.
				if (allowDistributedJunctionPatches)
				{
					try
					{
						// A candidate is taken only when exactly one of them contains an inner
						// point of the current replacement. If both or neither contain it, or any
						// call throws, the area decision runs instead.
						GeoPoint2D retainedPoint = currentReplacement.Area.GetSomeInnerPoint();
						bool firstContains = firstCandidate != null && firstCandidate.Area.Contains(retainedPoint, false);
						bool secondContains = secondCandidate != null && secondCandidate.Area.Contains(retainedPoint, false);
						if (firstContains != secondContains)
						{
							trimmedReplacement = firstContains ? firstCandidate : secondCandidate;
						}
						LogStage("single support rail retained-point test=" + firstContains.ToString() + "/" + secondContains.ToString());
					}
					catch
					{
						// If either candidate is geometrically degenerate, use the area decision below.
						trimmedReplacement = null;
					}
				}

				// Area decision. An area that throws stays 0 and is then treated as zero-area. The
				// threshold is Precision.eps or, if larger, the replacement area times 1e-12; a
				// replacement of area 100 gives a relative term of 1e-10.
				if (trimmedReplacement == null)
				{
					LogStage("single support rail area fallback started");
					firstFaceAreaForCutOnly = 0.0;
					secondFaceAreaForCutOnly = 0.0;
					try { if (firstCandidate != null) firstFaceAreaForCutOnly = Math.Abs(firstCandidate.Area.Area); } catch { }
					try { if (secondCandidate != null) secondFaceAreaForCutOnly = Math.Abs(secondCandidate.Area.Area); } catch { }
					double replacementAreaForCutOnly = 0.0;
					try { replacementAreaForCutOnly = Math.Abs(currentReplacement.Area.Area); } catch { }
					double zeroAreaThresholdForCutOnly = Math.Max(Precision.eps, replacementAreaForCutOnly * 1e-12);
					LogStage("single support rail area fallback completed");
					if (firstCandidate != null && firstFaceAreaForCutOnly <= zeroAreaThresholdForCutOnly)
					{
						trace?.Invoke("direct curved junction rejected zero-area candidate side=first area=" + firstFaceAreaForCutOnly.ToString("G17") + " threshold=" + zeroAreaThresholdForCutOnly.ToString("G17"));
						firstCandidate = null;
					}
					if (secondCandidate != null && secondFaceAreaForCutOnly <= zeroAreaThresholdForCutOnly)
					{
						trace?.Invoke("direct curved junction rejected zero-area candidate side=second area=" + secondFaceAreaForCutOnly.ToString("G17") + " threshold=" + zeroAreaThresholdForCutOnly.ToString("G17"));
						secondCandidate = null;
					}
					// If both candidates were discarded, trimmedReplacement stays null and the
					// method ends up returning false.
					if (firstCandidate == null)
					{
						trimmedReplacement = secondCandidate;
					}
					else if (secondCandidate == null)
					{
						trimmedReplacement = firstCandidate;
					}
					else
					{
						// The side with more samples from CountSelectedRailSamples wins. When the
						// counts tie, area decides: areas 3 and 7 keep 3 by default, or 7 with the
						// discard marker. Equal areas keep the first candidate either way.
						int firstRailSamples = BRepOperation.CountSelectedRailSamples(firstCandidate, ref context);
						int secondRailSamples = BRepOperation.CountSelectedRailSamples(secondCandidate, ref context);
						if (firstRailSamples != secondRailSamples)
						{
							trimmedReplacement = firstRailSamples > secondRailSamples ? firstCandidate : secondCandidate;
							trace?.Invoke("direct curved junction retained companion rails samples=" + firstRailSamples + "/" + secondRailSamples);
						}
						else if (discardSmallerSideBranch)
						{
							trimmedReplacement = firstFaceAreaForCutOnly >= secondFaceAreaForCutOnly ? firstCandidate : secondCandidate;
						}
						else
						{
							trimmedReplacement = firstFaceAreaForCutOnly <= secondFaceAreaForCutOnly ? firstCandidate : secondCandidate;
						}
					}
				}
				if (trimmedReplacement != null) {
				Edge closingEdge = null;
				bool firstClosesAtEnd1 = true;
				double bestClosingError = double.MaxValue;
				// Looks for the outline edge of the kept side whose endpoints match the rail's
				// endpoints. Each orientation is scored by its worse endpoint distance, and the
				// better orientation counts. For example, same-direction distances 0.001 and 0.003
				// score 0.003, reversed 5 and 6 score 6, so the error is 0.003 with
				// firstClosesAtEnd1 true.
				Edge[] closingCandidateEdges = trimmedReplacement.OutlineEdges.ToArray();
				foreach (Edge candidateEdge in closingCandidateEdges) {
					if (candidateEdge?.Curve3D == null || candidateEdge.Vertex1 == null || candidateEdge.Vertex2 == null)
						continue;
					double candidatePositive = Math.Max(candidateEdge.Vertex1.Position | junctionRail.Vertex1.Position, candidateEdge.Vertex2.Position | junctionRail.Vertex2.Position);
					double candidateNegative = Math.Max(candidateEdge.Vertex1.Position | junctionRail.Vertex2.Position, candidateEdge.Vertex2.Position | junctionRail.Vertex1.Position);
					double candidateError = Math.Min(candidatePositive, candidateNegative);
					if (candidateError < bestClosingError) {
						bestClosingError = candidateError;
						closingEdge = candidateEdge;
						firstClosesAtEnd1 = candidatePositive <= candidateNegative;
					}
				}
				// The same 20 times endpointTolerance limit as the outline search. From here on, a
				// false return leaves the chosen candidate in the out parameter.
				if (closingEdge == null || bestClosingError > endpointTolerance * 20.0) {
					if (closingEdge != null) {
						trace?.Invoke("dcj provisional=" + closingEdge.GetHashCode() + " q0=" + BRepOperation.DescribePoint(closingEdge.Vertex1.Position));
						trace?.Invoke("dcj provisional=" + closingEdge.GetHashCode() + " q1=" + BRepOperation.DescribePoint(closingEdge.Vertex2.Position));
					}
					trace?.Invoke("direct curved junction provisional closing edge failed error=" + bestClosingError.ToString("G17"));
					return false;
				}
				Face owner = physicalOwner;
				if (owner == null || !owner.AllEdges.Contains(junctionRail))
				{
					trace?.Invoke("direct curved junction calculation rail has no physical owner helper=" + junctionRail.GetHashCode());
					return false;
				}
				// A null result from CommitTrimmedCalculationEdge stops the commit before any face
				// is changed here.
				Edge committedEdge = CommitTrimmedCalculationEdge(closingEdge);
				if (committedEdge == null)
				{
					trace?.Invoke("direct curved junction official trimmed rail creation failed helper=" + junctionRail.GetHashCode());
					return false;
				}
				// Replaces the rail with the committed edge in both the trimmed replacement and
				// the owner. The flag tells it which closing-edge vertex matches the rail's first
				// vertex.
				if (!CommitSelectedPhysicalEdge(junctionRail, owner, committedEdge, firstClosesAtEnd1, new[] { trimmedReplacement, owner }, "physical-trimmed-terminal-boundary-committed"))
				{
					trace?.Invoke("direct curved junction physical edge commit/delete failed");
					return false;
				}
				// Checks after the commit: the new edge is in both faces and not deleted or
				// marked, and the rail is gone from both faces and counted as removed.
				if (!trimmedReplacement.AllEdges.Contains(committedEdge) || !owner.AllEdges.Contains(committedEdge) || IsDeletedOrMarkedEdge(committedEdge)
					|| trimmedReplacement.AllEdges.Contains(junctionRail) || owner.AllEdges.Contains(junctionRail) || !IsRemovedEdge(junctionRail))
				{
					trace?.Invoke("direct curved junction physical terminal boundary commit audit failed helper=" + junctionRail.GetHashCode());
					return false;
				}
				// Recorded with the trimmed face first and the owner second. A later trim whose
				// rail is this edge takes the owner from Item2, or from the first of the pair not
				// on the support.
				knownIntersections[committedEdge] = new Tuple<Face, Face>(trimmedReplacement, owner);
				trace?.Invoke("direct curved junction exact support edge shared rail=" + committedEdge.GetHashCode() + " helper=" + junctionRail.GetHashCode() + " surface=" + sourceSupport.Surface.GetType().Name + " curve=" + committedEdge.Curve3D.GetType().Name);
			}
				// Also reached when no candidate was chosen. The method then returns false with a
				// null out parameter.
				trace?.Invoke("direct curved junction support trim prepared surface=" + sourceSupport.Surface.GetType().Name + " areas=" + firstFaceAreaForCutOnly.ToString("G17") + "/" + secondFaceAreaForCutOnly.ToString("G17"));
				if (trimmedReplacement != null)
				{
					foreach (Edge retainedEdge in trimmedReplacement.OutlineEdges)
					{
						trace?.Invoke("direct curved junction retained edge=" + (retainedEdge.Curve3D?.GetType().Name ?? "null") + " " + (retainedEdge.Vertex1?.Position.ToString() ?? "null") + "->" + (retainedEdge.Vertex2?.Position.ToString() ?? "null"));
					}
				}
				return trimmedReplacement != null;
			}

			/// <summary>
			/// Returns a global outline position: segment index plus local parameter. Each segment
			/// projects targetUv with PositionOf, clamped to [0,1] and mapped to 3D on the
			/// replacement surface. The segment whose point lies nearest targetPoint in 3D wins, so
			/// a hit on segment 2 at 0.25 gives 2.25.
			/// </summary>
			internal bool FindOutlinePosition(GeoPoint2D targetUv, GeoPoint targetPoint, out double outlineParameter, out double outlineGap, ref RailTrimContext context)
			{
				outlineParameter = 0.0;
				double bestDistance = double.MaxValue;
				ICurve2D[] outlineSegments = context.outline.Segments;
				for (int k = 0; k < outlineSegments.Length; k++)
				{
					ICurve2D segment = outlineSegments[k];
					double parameter = segment.PositionOf(targetUv);
					if (!double.IsFinite(parameter))
					{
						continue;
					}
					// Clamping keeps a projection beyond a segment end on that segment's endpoint,
					// so the 3D distance is measured to a real outline point.
					parameter = Math.Max(0.0, Math.Min(1.0, parameter));
					GeoPoint segmentPoint = context.currentReplacement.Surface.PointAt(segment.PointAt(parameter));
					double distance = segmentPoint | targetPoint;
					if (distance < bestDistance)
					{
						bestDistance = distance;
						outlineParameter = k + parameter;
					}
				}
				// Snapping within 1e-10 puts a position at a vertex exactly on a segment boundary.
				// The wrap then maps it into [0, count): on four segments, segment 3 at parameter
				// 1 gives 4.0, which becomes 0.
				double nearestInteger = Math.Round(outlineParameter);
				if (Math.Abs(outlineParameter - nearestInteger) <= 1e-10)
				{
					outlineParameter = nearestInteger;
				}
				int globalCount = outlineSegments.Length;
				while (outlineParameter < 0.0)
				{
					outlineParameter += globalCount;
				}
				while (outlineParameter >= globalCount)
				{
					outlineParameter -= globalCount;
				}
				// When no segment gave a finite parameter, the position is 0 and the gap is
				// double.MaxValue, so the result is false.
				outlineGap = bestDistance;
				return bestDistance <= endpointTolerance * 20.0;
			}
			/// <summary>
			/// A candidate counts as on the support if it is the current replacement or source
			/// support itself. Otherwise its surface and domain must match the source support's
			/// within endpointTolerance. A null surface or any exception gives false.
			/// </summary>
			internal bool IsSameSurfaceFaceForCut(Face candidate, ref RailTrimContext context)
			{
				if (candidate?.Surface == null)
				{
					return false;
				}
				if (candidate == context.currentReplacement || candidate == context.sourceSupport)
				{
					return true;
				}
				try
				{
					ModOp2D ignored;
					return candidate.Surface.SameGeometry(candidate.Domain, context.sourceSupport.Surface, context.sourceSupport.Domain, endpointTolerance, out ignored);
				}
				catch
				{
					return false;
				}
			}
			/// <summary>
			/// Returns true without adding a cut in three cases, tried in this order: the face is
			/// the closed common support, a mixed open-chain replacement exists, or a closed curved
			/// common replacement was just prepared. Otherwise a quadrilateral or triangular cut
			/// shape is added to cutsByFace.
			/// </summary>
			internal bool TryBuildCutForSurfaceFace(Edge selectedEdge, Face supportFace, Edge tangentRail, bool hasDegenerateTangent, GeoPoint degenerateTangent)
			{
				SupportCutContext context = default;
				context.supportFace = supportFace;
				if (selectedEdge == null || supportFace == null || (tangentRail?.Curve3D == null && !hasDegenerateTangent))
				{
					return false;
				}
				if (supportFace == directClosedCommonSupport)
				{
					return true;
				}
				// Mixed-topology smooth chain support may already have produced its replacement.
				// Use that replacement directly first.
				if (allowMixedOpenSmoothChain && !hasDegenerateTangent)
				{
					// A replacement found for the first time is stored, and the face's pending
					// cuts are dropped so the replacement takes their place.
					if (!directReplacementFacesByFace.ContainsKey(supportFace) && TryGetMixedOpenChainCurrentReplacement(supportFace, out Face newestReplacement))
					{
						directReplacementFacesByFace[supportFace] = newestReplacement;
						cutsByFace.Remove(supportFace);
					}
					if (directReplacementFacesByFace.ContainsKey(supportFace))
					{
						return true;
					}
				}
				// Only tried when closed smooth loops and curved common support are not both
				// allowed.
				if (!hasDegenerateTangent && !(allowClosedSmoothLoop && allowCurvedCommonSupport) && TryPrepareClosedCurvedCommonReplacement(selectedEdge, supportFace, tangentRail, out Face closedReplacement))
				{
					// A closed circular/elliptical common support is not a polygon.
					// Its replacement is prepared here.
					directReplacementFacesByFace[supportFace] = closedReplacement;
					return true;
				}
				GeoPoint selectedStart = selectedEdge.Vertex1.Position;
				GeoPoint selectedEnd = selectedEdge.Vertex2.Position;
				GeoPoint tangentStart;
				GeoPoint tangentEnd;
				if (hasDegenerateTangent)
				{
					// A degenerate tangent rail collapses to one point.  Use that point as the corner.
					tangentStart = degenerateTangent;
					tangentEnd = degenerateTangent;
				}
				else
				{
					// Pairs the tangent rail's ends with the selected edge's ends by the smaller
					// summed distance. For example, same 0.2+0.3=0.5 against cross 4+4.1 keeps
					// Vertex1 as tangentStart, next to selectedStart.
					double sameAssignment = (selectedStart | tangentRail.Vertex1.Position) + (selectedEnd | tangentRail.Vertex2.Position);
					double crossAssignment = (selectedStart | tangentRail.Vertex2.Position) + (selectedEnd | tangentRail.Vertex1.Position);
					if (sameAssignment <= crossAssignment)
					{
						tangentStart = tangentRail.Vertex1.Position;
						tangentEnd = tangentRail.Vertex2.Position;
					}
					else
					{
						tangentStart = tangentRail.Vertex2.Position;
						tangentEnd = tangentRail.Vertex1.Position;
					}
				}
				bool constructedTangentBorder = false;
				SimpleShape candidateShape;
				if (hasDegenerateTangent)
				{
					// A degenerate rail turns the cut into a triangle: the selected edge plus two
					// lines that meet at the single point.
					candidateShape = BRepOperation.MakeProjectedCutShape(supportFace, new ICurve[]
					{
						selectedEdge.Curve3D.Clone(),
						Line.TwoPoints(selectedEnd, tangentEnd),
						Line.TwoPoints(tangentStart, selectedStart)
					});
				}
				else
				{
				candidateShape = null;
				ICurve2D draftSelectedPcurve = selectedEdge.Curve2D(supportFace)?.Clone();
				ICurve2D draftTangentPcurve = tangentRail.Curve2D(supportFace)?.Clone();
				trace?.Invoke("direct support pcurves selected=" + (draftSelectedPcurve != null).ToString() + " tangent=" + (draftTangentPcurve != null).ToString() + " support=" + (supportFace.Surface?.GetType().Name ?? "null"));
				if (draftSelectedPcurve != null && draftTangentPcurve != null)
				{
					// The tangent pcurve is oriented from tangentEnd to tangentStart. The loop of
					// selected edge, line, tangent rail, line then runs head to tail. Both
					// orientations must fit within tolerance, or the projected fallback is used.
					bool referenceSelectedPcurve = OrientSupportPcurveAndCheckAssignment(draftSelectedPcurve, selectedStart, selectedEnd, ref context);
					bool referenceTangentPcurve = OrientSupportPcurveAndCheckAssignment(draftTangentPcurve, tangentEnd, tangentStart, ref context);
					trace?.Invoke("direct support pcurve orientation selected=" + referenceSelectedPcurve.ToString() + " tangent=" + referenceTangentPcurve.ToString());
					if (referenceSelectedPcurve && referenceTangentPcurve)
					{
					GeoPoint2D selectedEndUv = draftSelectedPcurve.EndPoint;
					GeoPoint2D tangentStartUv = draftTangentPcurve.StartPoint;
					double uShift = 0.0;
					double vShift = 0.0;
					// Shifts the tangent pcurve by whole periods next to the selected end. With
					// UPeriod 2π, selected end u=0.1 and tangent start u=6.2, (0.1−6.2)/6.283 ≈
					// −0.97 rounds to −1. The shift is −2π, which moves the start to about −0.08.
					if (supportFace.Surface.IsUPeriodic && double.IsFinite(supportFace.Surface.UPeriod) && supportFace.Surface.UPeriod > Precision.eps)
					{
						uShift = Math.Round((selectedEndUv.x - tangentStartUv.x) / supportFace.Surface.UPeriod) * supportFace.Surface.UPeriod;
					}
					if (supportFace.Surface.IsVPeriodic && double.IsFinite(supportFace.Surface.VPeriod) && supportFace.Surface.VPeriod > Precision.eps)
					{
						vShift = Math.Round((selectedEndUv.y - tangentStartUv.y) / supportFace.Surface.VPeriod) * supportFace.Surface.VPeriod;
					}
					if (uShift != 0.0 || vShift != 0.0)
					{
						draftTangentPcurve = draftTangentPcurve.GetModified(ModOp2D.Translate(uShift, vShift));
					}
					// Use the exact support ribbon with its endpoint closure: selected edge,
					// closing side, tangent edge then return.
					Border candidate = Border.FromOrientedList(new ICurve2D[]
					{
						draftSelectedPcurve,
						new Line2D(draftSelectedPcurve.EndPoint, draftTangentPcurve.StartPoint),
						draftTangentPcurve,
						new Line2D(draftTangentPcurve.EndPoint, draftSelectedPcurve.StartPoint)
					});
					if (candidate != null)
					{
						candidateShape = new SimpleShape(candidate);
						constructedTangentBorder = true;
					}
					trace?.Invoke("direct support border result=" + (candidateShape != null).ToString());
					}
				}
				// Reached when a pcurve is missing, either orientation fails, or
				// Border.FromOrientedList returns null. The 3D loop is then projected onto the
				// support face instead.
				if (candidateShape == null)
				{
					trace?.Invoke("direct support projected fallback begin");
					candidateShape = BRepOperation.MakeProjectedCutShape(supportFace, new ICurve[]
					{
						selectedEdge.Curve3D.Clone(),
						Line.TwoPoints(selectedEnd, tangentEnd),
						tangentRail.Curve3D.Clone(),
						Line.TwoPoints(tangentStart, selectedStart)
					});
					trace?.Invoke("direct support projected fallback end result=" + (candidateShape != null).ToString());
				}
				}
				// Moves the shape's centre by whole periods into the period of the support area's
				// centre. The rounding works the same way as the tangent pcurve shift above.
				if (candidateShape != null && (supportFace.Surface.IsUPeriodic || supportFace.Surface.IsVPeriodic))
				{
					// A projected support border may start on the replacement seam.
					// Place its period near the original support.
					BoundingRect support = supportFace.Area.GetExtent();
					BoundingRect candidateExtent = candidateShape.GetExtent();
					GeoPoint2D supportCenter = support.GetCenter();
					GeoPoint2D candidateCenter = candidateExtent.GetCenter();
					double shiftU = 0.0;
					double shiftV = 0.0;
					if (supportFace.Surface.IsUPeriodic && double.IsFinite(supportFace.Surface.UPeriod) && supportFace.Surface.UPeriod > Precision.eps)
					{
						shiftU = Math.Round((supportCenter.x - candidateCenter.x) / supportFace.Surface.UPeriod) * supportFace.Surface.UPeriod;
					}
					if (supportFace.Surface.IsVPeriodic && double.IsFinite(supportFace.Surface.VPeriod) && supportFace.Surface.VPeriod > Precision.eps)
					{
						shiftV = Math.Round((supportCenter.y - candidateCenter.y) / supportFace.Surface.VPeriod) * supportFace.Surface.VPeriod;
					}
					if (shiftU != 0.0 || shiftV != 0.0)
					{
						candidateShape = candidateShape.GetModified(ModOp2D.Translate(shiftU, shiftV));
					}
				}
				// Only shapes not built from the pcurve border are rejected for tiny area, below
				// localPrecision squared, which is 1e-12 for a localPrecision of 1e-6. The
				// degenerate triangle is one of these.
				if (candidateShape == null || (!constructedTangentBorder && Math.Abs(candidateShape.Area) <= localPrecision * localPrecision))
				{
					return false;
				}
				BRepOperation.AddCutShape(cutsByFace, supportFace, candidateShape);
				return true;
			}

			/// <summary>
			/// Reverses the curve in place when the swapped endpoint pairing is closer in 3D. The
			/// caller therefore keeps using the oriented curve. The result is true when the better
			/// summed endpoint distance is at most 4 times endpointTolerance.
			/// </summary>
			internal bool OrientSupportPcurveAndCheckAssignment(ICurve2D curve, GeoPoint expectedStart, GeoPoint expectedEnd, ref SupportCutContext context)
			{
				GeoPoint curveStart = context.supportFace.Surface.PointAt(curve.StartPoint);
				GeoPoint curveEnd = context.supportFace.Surface.PointAt(curve.EndPoint);
				double sameAssignment = (curveStart | expectedStart) + (curveEnd | expectedEnd);
				double reversedAssignment = (curveStart | expectedEnd) + (curveEnd | expectedStart);
				if (reversedAssignment < sameAssignment)
				{
					curve.Reverse();
					sameAssignment = reversedAssignment;
				}
				return sameAssignment <= endpointTolerance * 4.0;
			}
		}
}
}
