/*
 * Closes a closed, smooth chain of selected edges in which some edges have no fillet yet, as long
 * as each such edge lies between a plane and a cylinder whose radius is smaller than the requested
 * fillet radius. In the first pass, each open edge gets its two filleted neighbours, whose tangent
 * rails on the shared plane are extended until they meet at a pole. Both neighbour stripes are
 * then trimmed to that pole and written back through ReplaceFilletStripe, which keeps
 * filletStripes, rawFillets and tangentialIntersectionEdges in step. In the second pass, a Coons
 * transition face is built for each recorded junction, its edges are shared with the stripes and
 * the cylinder face, and it is stored as that edge's raw fillet. The collapsed-wall helpers
 * project a shifted point onto a plane or cylinder support face, and build a boundary curve on
 * that face between two wall points.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
		private sealed partial class FilletStripesState
		{
			/// <summary>
			/// Returns true only when every chain edge has a raw fillet after both passes. If a
			/// later step returns false, any stripe already replaced for an earlier open edge stays
			/// replaced.
			/// </summary>
			internal bool TryCloseExistingFilletOverruns()
			{
				// Holds the common plane, the pole and the far section ends. It is passed by ref
				// to the stripe-end helpers, so it must be filled before they are called.
				PoleJunctionScope junction = default(PoleJunctionScope);
				// Needs an exact, closed, smooth selection that is not yet complete and has at
				// least two fillets. Each gap needs two filleted neighbours.
				if (!this.exactClosedSmoothSelectedChain || this.rawFillets.Count == this.edges.Length || this.rawFillets.Count < 2)
				{
					return false;
				}
				OverrunToleranceScope tolerances = default(OverrunToleranceScope);
				// The tolerance is the larger of a radius-relative part and an absolute floor. For
				// example, radius 3 gives a relative part of 3e-6.
				tolerances.overrunTolerance = Math.Max(Math.Abs(this.radius) * 1E-06, Precision.eps * 1000.0);
				// Null entries are excluded by the predicate, so only real edges that lack a raw
				// fillet are open.
				List<Edge> openEdges = Enumerable.ToList<Edge>(Enumerable.Where<Edge>(this.edges, new Func<Edge, bool>(this.IsSelectedEdgeWithoutFillet)));
				if (openEdges.Count == 0)
				{
					return false;
				}
				List<ValueTuple<Edge, Face, Face, Edge, Vertex, Edge, Vertex, ValueTuple<GeoPoint>>> transitions = new List<ValueTuple<Edge, Face, Face, Edge, Vertex, Edge, Vertex, ValueTuple<GeoPoint>>>();
				foreach (Edge source in openEdges)
				{
					// First tries the primary face as the plane and the secondary face as the
					// cylinder. If either test fails, the roles are swapped.
					PlaneSurface plane = (source.PrimaryFace != null) ? (source.PrimaryFace.Surface as PlaneSurface) : null;
					junction.commonPlane = source.PrimaryFace;
					Face cylinderFace = source.SecondaryFace;
					ICylinder cylinder = BRepOperation.CylinderOf(cylinderFace);
					if (plane == null || cylinder == null)
					{
						plane = ((source.SecondaryFace != null) ? (source.SecondaryFace.Surface as PlaneSurface) : null);
						junction.commonPlane = source.SecondaryFace;
						cylinderFace = source.PrimaryFace;
						cylinder = BRepOperation.CylinderOf(cylinderFace);
					}
					bool smallerCylinderFillet = false;
					if (plane != null && cylinder != null)
					{
						Ellipse ellipse = source.Curve3D as Ellipse;
						// Accepts only a circular edge whose circle radius matches the cylinder
						// radius, where the requested radius exceeds the cylinder radius by more
						// than the tolerance. Example: cylinder 2 and requested 3 pass the radius
						// test. The circle radius may then differ from 2 by at most max(20·tol,
						// 2e-5).
						smallerCylinderFillet = ellipse != null && ellipse.IsCircle && !(this.radius <= cylinder.Radius + tolerances.overrunTolerance) && !(Math.Abs(ellipse.Radius - cylinder.Radius) > Math.Max(tolerances.overrunTolerance * 20.0, cylinder.Radius * 1E-05));
					}
					if (!smallerCylinderFillet)
					{
						this.WriteTrace("closed existing-overrun reject: missing stripe is not a smaller plane/cylinder fillet");
						return false;
					}
					// Collects each chain edge that touches either end vertex of the source,
					// together with the vertex they share. An edge that touches both ends is added
					// twice.
					List<ValueTuple<Edge, Vertex>> neighbours = new List<ValueTuple<Edge, Vertex>>();
					foreach (Edge other in this.edges)
					{
						if (other != null && other != source)
						{
							if (other.Vertex1 == source.Vertex1 || other.Vertex2 == source.Vertex1)
							{
								neighbours.Add(new ValueTuple<Edge, Vertex>(other, source.Vertex1));
							}
							if (other.Vertex1 == source.Vertex2 || other.Vertex2 == source.Vertex2)
							{
								neighbours.Add(new ValueTuple<Edge, Vertex>(other, source.Vertex2));
							}
						}
					}
					// Keeps only edges that have both a raw fillet and a stripe, and caches the
					// predicate delegate in fyi. Grouping by edge keeps the first pair, so an edge
					// that touches both ends counts once.
					neighbours = Enumerable.ToList<ValueTuple<Edge, Vertex>>(Enumerable.Select<IGrouping<Edge, ValueTuple<Edge, Vertex>>, ValueTuple<Edge, Vertex>>(Enumerable.GroupBy<ValueTuple<Edge, Vertex>, Edge>(Enumerable.Where<ValueTuple<Edge, Vertex>>(neighbours, this.fyi ?? (this.fyi = new Func<ValueTuple<Edge, Vertex>, bool>(this.HasRawFilletAndStripe))), (ValueTuple<Edge, Vertex> _) => _.Item1), (IGrouping<Edge, ValueTuple<Edge, Vertex>> _) => _.FirstOrDefault<ValueTuple<Edge, Vertex>>()));
					// The gap must be bordered by exactly two distinct filleted edges, one at each
					// vertex.
					if (neighbours.Count != 2)
					{
						this.WriteTrace("closed existing-overrun reject: expected two regular neighbours");
						return false;
					}
					Edge firstNeighbour = neighbours[0].Item1;
					Vertex firstVertex = neighbours[0].Item2;
					Edge secondNeighbour = neighbours[1].Item1;
					Vertex secondVertex = neighbours[1].Item2;
					// These indexers cannot miss, because the filter above required a stripe for
					// both edges.
					IxviToFilletStripeData firstStripe = this.filletStripes[firstNeighbour];
					IxviToFilletStripeData secondStripe = this.filletStripes[secondNeighbour];
					// For each neighbour, one rail lies on the common plane and the other on its
					// opposite support. The section edge is the one at the shared vertex.
					Edge firstCommonRail = BRepOperation.TangentRailOnPlane(firstStripe, junction.commonPlane);
					Edge secondCommonRail = BRepOperation.TangentRailOnPlane(secondStripe, junction.commonPlane);
					Edge firstOtherRail = BRepOperation.OtherTangentRail(firstStripe, junction.commonPlane);
					Edge secondOtherRail = BRepOperation.OtherTangentRail(secondStripe, junction.commonPlane);
					Edge firstSection = BRepOperation.SectionEdgeAtVertex(firstStripe, firstVertex);
					Edge secondSection = BRepOperation.SectionEdgeAtVertex(secondStripe, secondVertex);
					if (firstCommonRail?.Curve3D == null || secondCommonRail?.Curve3D == null || firstOtherRail?.Curve3D == null || secondOtherRail?.Curve3D == null || firstSection?.Curve3D == null || secondSection?.Curve3D == null)
					{
						this.WriteTrace("closed existing-overrun reject: neighbour stripe data incomplete");
						return false;
					}
					// The far contact is the section end that lies farther from the contact on the
					// plane. It feeds the stripe-end helpers through the junction.
					GeoPoint firstContact = BRepOperation.ContactPointOnPlane(firstSection, junction.commonPlane);
					GeoPoint secondContact = BRepOperation.ContactPointOnPlane(secondSection, junction.commonPlane);
					junction.firstOtherContact = ((firstSection.Curve3D.StartPoint | firstContact) <= (firstSection.Curve3D.EndPoint | firstContact)) ? firstSection.Curve3D.EndPoint : firstSection.Curve3D.StartPoint;
					junction.secondOtherContact = ((secondSection.Curve3D.StartPoint | secondContact) <= (secondSection.Curve3D.EndPoint | secondContact)) ? secondSection.Curve3D.EndPoint : secondSection.Curve3D.StartPoint;
					string reason;
					// The pole is where the two continued plane rails meet. Both trims aim at this
					// point.
					if (!this.TryFindCommonRailPole(junction.commonPlane, firstCommonRail, firstContact, secondCommonRail, secondContact, out junction.pole, out reason, ref tolerances))
					{
						this.WriteTrace("closed existing-overrun reject: " + reason);
						return false;
					}
					ICurve trimmedCurve;
					GeoPoint trimmedPoint;
					IxviToFilletStripeData firstTrimmed;
					string firstTrimReason;
					// Trims the first stripe toward the pole. The end points on both supports are
					// derived from the junction state. A false result or a null stripe rejects the
					// whole operation.
					if (!BRepOperation.gav(junction.commonPlane, firstNeighbour, firstStripe, firstSection.Curve3D, firstContact, junction.pole, firstCommonRail, out firstTrimmed, out trimmedCurve, out trimmedPoint, out firstTrimReason, new GeoPoint?(BRepOperation.FirstStripeEndOnSupport(firstStripe.Support1, ref junction)), new GeoPoint?(BRepOperation.FirstStripeEndOnSupport(firstStripe.Support2, ref junction)), null) || firstTrimmed == null)
					{
						this.WriteTrace("closed existing-overrun reject: first stripe trim " + (firstTrimReason ?? "failed"));
						return false;
					}
					// The stripe is written back before the second neighbour is read again. The
					// second trim then starts from the current dictionary entry and freshly
					// computed rail, section, contact and far end.
					this.ReplaceFilletStripe(firstNeighbour, firstStripe, firstTrimmed);
					secondStripe = this.filletStripes[secondNeighbour];
					secondCommonRail = BRepOperation.TangentRailOnPlane(secondStripe, junction.commonPlane);
					secondSection = BRepOperation.SectionEdgeAtVertex(secondStripe, secondVertex);
					secondContact = BRepOperation.ContactPointOnPlane(secondSection, junction.commonPlane);
					junction.secondOtherContact = ((secondSection.Curve3D.StartPoint | secondContact) <= (secondSection.Curve3D.EndPoint | secondContact)) ? secondSection.Curve3D.EndPoint : secondSection.Curve3D.StartPoint;
					string secondTrimReason;
					IxviToFilletStripeData secondTrimmed;
					if (!BRepOperation.gav(junction.commonPlane, secondNeighbour, secondStripe, secondSection.Curve3D, secondContact, junction.pole, secondCommonRail, out secondTrimmed, out trimmedCurve, out trimmedPoint, out secondTrimReason, new GeoPoint?(BRepOperation.SecondStripeEndOnSupport(secondStripe.Support1, ref junction)), new GeoPoint?(BRepOperation.SecondStripeEndOnSupport(secondStripe.Support2, ref junction)), null) || secondTrimmed == null)
					{
						this.WriteTrace("closed existing-overrun reject: second stripe trim " + (secondTrimReason ?? "failed"));
						return false;
					}
					this.ReplaceFilletStripe(secondNeighbour, secondStripe, secondTrimmed);
					// Records the junction for the second pass: source, plane, cylinder face, both
					// neighbours with their vertices, and the pole in Rest.
					transitions.Add(new ValueTuple<Edge, Face, Face, Edge, Vertex, Edge, Vertex, ValueTuple<GeoPoint>>(source, junction.commonPlane, cylinderFace, firstNeighbour, firstVertex, secondNeighbour, secondVertex, new ValueTuple<GeoPoint>(junction.pole)));
					this.WriteTrace(string.Concat(new string[]
					{
						"closed existing-overrun prepared sourceR=",
						cylinder.Radius.ToString("G17"),
						" requestedR=",
						this.radius.ToString("G17"),
						" pole=",
						junction.pole.ToString()
					}));
				}
				// Faces are built only after every gap has trimmed its neighbours. Each section is
				// therefore read from the final stripes.
				foreach (ValueTuple<Edge, Face, Face, Edge, Vertex, Edge, Vertex, ValueTuple<GeoPoint>> transition in transitions)
				{
					IxviToFilletStripeData firstStripe = this.filletStripes[transition.Item4];
					IxviToFilletStripeData secondStripe = this.filletStripes[transition.Item6];
					Edge firstSection = BRepOperation.SectionEdgeAtVertex(firstStripe, transition.Item5);
					Edge secondSection = BRepOperation.SectionEdgeAtVertex(secondStripe, transition.Item7);
					// Besides the section edge itself, the curve used for geometry comes from
					// StripeSectionCurve.
					ICurve firstSectionCurve = BRepOperation.StripeSectionCurve(firstStripe, firstSection);
					ICurve secondSectionCurve = BRepOperation.StripeSectionCurve(secondStripe, secondSection);
					if (firstSection?.Curve3D == null || secondSection?.Curve3D == null || firstSectionCurve == null || secondSectionCurve == null)
					{
						return false;
					}
					// On each section curve, the end nearer the common plane is the pole end and
					// the other end is the wall end.
					GeoPoint firstPoleEnd = (transition.Item2.Surface.GetDistance(firstSectionCurve.StartPoint) <= transition.Item2.Surface.GetDistance(firstSectionCurve.EndPoint)) ? firstSectionCurve.StartPoint : firstSectionCurve.EndPoint;
					GeoPoint secondPoleEnd = (transition.Item2.Surface.GetDistance(secondSectionCurve.StartPoint) <= transition.Item2.Surface.GetDistance(secondSectionCurve.EndPoint)) ? secondSectionCurve.StartPoint : secondSectionCurve.EndPoint;
					GeoPoint firstWallEnd = ((firstSectionCurve.StartPoint | firstPoleEnd) <= (firstSectionCurve.EndPoint | firstPoleEnd)) ? firstSectionCurve.EndPoint : firstSectionCurve.StartPoint;
					GeoPoint secondWallEnd = ((secondSectionCurve.StartPoint | secondPoleEnd) <= (secondSectionCurve.EndPoint | secondPoleEnd)) ? secondSectionCurve.EndPoint : secondSectionCurve.StartPoint;
					// Both rebuilt sections must reach the recorded pole within 20 times the
					// tolerance.
					if ((firstPoleEnd | transition.Rest.Item1) > tolerances.overrunTolerance * 20.0 || (secondPoleEnd | transition.Rest.Item1) > tolerances.overrunTolerance * 20.0)
					{
						this.WriteTrace("closed existing-overrun reject: rebuilt sections do not meet the common pole");
						return false;
					}
					// Each shift measures how far the rounded wall end moved from its original
					// vertex. The shifts must agree within 40·tol, and their average translates
					// the source edge to form the lower boundary. Example: shifts (0,0,1) and
					// (0,0,1.00001) differ by 1e-5.
					GeoVector firstShift = firstWallEnd - transition.Item5.Position;
					GeoVector secondShift = secondWallEnd - transition.Item7.Position;
					GeoVector shiftDifference = firstShift - secondShift;
					if (shiftDifference.Length > tolerances.overrunTolerance * 40.0)
					{
						this.WriteTrace("closed existing-overrun reject: rounded-wall translations disagree " + firstShift.ToString() + "/" + secondShift.ToString());
						return false;
					}
					ICurve lowerCurve = transition.Item1.Curve3D.CloneModified(ModOp.Translate(0.5 * (firstShift + secondShift)));
					if (lowerCurve == null)
					{
						return false;
					}
					// Pairs the ends both ways and reverses the curve when the swapped pairing
					// fits better. The minimum does not depend on the reversal, so the check below
					// stays valid.
					double startToFirst = lowerCurve.StartPoint | firstWallEnd;
					double endToSecond = lowerCurve.EndPoint | secondWallEnd;
					double startToSecond = lowerCurve.StartPoint | secondWallEnd;
					double endToFirst = lowerCurve.EndPoint | firstWallEnd;
					if (startToFirst + endToSecond > startToSecond + endToFirst)
					{
						lowerCurve.Reverse();
					}
					if (Math.Min(startToFirst + endToSecond, startToSecond + endToFirst) > tolerances.overrunTolerance * 40.0)
					{
						return false;
					}
					// Snaps the ends of the lower curve exactly onto the two wall ends.
					BRepOperation.IxviToForceCurveEndPoints(lowerCurve, firstWallEnd, secondWallEnd);
					ICurve firstBoundary = firstSectionCurve.Clone();
					ICurve secondBoundary = secondSectionCurve.Clone();
					// Both section boundaries are oriented to start at the pole.
					if ((firstBoundary.StartPoint | transition.Rest.Item1) > (firstBoundary.EndPoint | transition.Rest.Item1))
					{
						firstBoundary.Reverse();
					}
					if ((secondBoundary.StartPoint | transition.Rest.Item1) > (secondBoundary.EndPoint | transition.Rest.Item1))
					{
						secondBoundary.Reverse();
					}
					ICurve secondReversed = secondBoundary.Clone();
					secondReversed.Reverse();
					// A zero-length line at the pole closes the fourth side of the patch.
					ICurve poleCurve = Line.TwoPoints(transition.Rest.Item1, transition.Rest.Item1);
					ICurve firstReversed = firstBoundary.Clone();
					firstReversed.Reverse();
					// Boundaries in order: lower curve from the first wall end to the second,
					// second section from its wall end to the pole, the point curve, then first
					// section from its wall end to the pole.
					CoonsBoundarySurface coonsBoundarySurface = new CoonsBoundarySurface(lowerCurve, secondReversed, poleCurve, firstReversed);
					// The face is trimmed to the full unit parameter square of the Coons surface.
					Face transitionFace = Face.MakeFace(coonsBoundarySurface, new SimpleShape(Border.MakeRectangle(0.0, 1.0, 0.0, 1.0)));
					if (transitionFace == null)
					{
						return false;
					}
					transitionFace.UserData[IxviToExistingFilletOverrunTransitionFaceKey] = true;
					try
					{
						// Orientation probe: a point offset from the face centre along the normal.
						// If the point lies inside the solid being rounded, the face is flipped.
						// Radius 3 gives an offset of max(3e-4, 10·tol).
						GeoPoint center = transitionFace.Surface.PointAt(new GeoPoint2D(0.5, 0.5));
						GeoVector normal = transitionFace.Surface.GetNormal(new GeoPoint2D(0.5, 0.5));
						if (!normal.IsNullVector())
						{
							normal.Norm();
							if (this.toRound.Contains(center + Math.Max(Math.Abs(this.radius) * 0.0001, tolerances.overrunTolerance * 10.0) * normal))
							{
								transitionFace.ReverseOrientation();
							}
						}
					}
					catch
					{
					}
					// The face takes the attributes of the plane face. A failure here leaves the
					// face without them.
					try
					{
						transitionFace.CopyAttributes(transition.Item2);
					}
					catch
					{
					}
					string firstShareReason = null;
					string secondShareReason = null;
					Edge sharedEdge;
					// When the first share fails only because both wires run the same way, the
					// face is flipped and the share is tried once more. The second stripe is
					// shared only after the first share succeeds.
					bool shared = BRepOperation.TryShareSectionEdge(firstStripe, firstSection, transitionFace, firstBoundary, out sharedEdge, out firstShareReason, ref tolerances);
					if (!shared && firstShareReason != null && firstShareReason.Contains("same wire orientation", StringComparison.Ordinal))
					{
						transitionFace.ReverseOrientation();
						shared = BRepOperation.TryShareSectionEdge(firstStripe, firstSection, transitionFace, firstBoundary, out sharedEdge, out firstShareReason, ref tolerances);
					}
					if (!shared || !BRepOperation.TryShareSectionEdge(secondStripe, secondSection, transitionFace, secondBoundary, out sharedEdge, out secondShareReason, ref tolerances))
					{
						this.WriteTrace("closed existing-overrun reject: transition section share " + firstShareReason + "/" + secondShareReason);
						return false;
					}
					Edge lowerEdge;
					string prepareReason;
					// Places an edge that matches the lower curve exactly on the transition face,
					// within 10·tol.
					if (!BRepOperation.PrepareExactBoundaryOnFaceForIxviTo(transitionFace, lowerCurve, tolerances.overrunTolerance * 10.0, out lowerEdge, out prepareReason))
					{
						this.WriteTrace("closed existing-overrun reject: lower prepare " + prepareReason);
						return false;
					}
					// The lower curve projected into the cylinder's parameter space is used to
					// share the lower edge with the cylinder face through fyq.
					ICurve2D projectedCurve = transition.Item3.Surface.GetProjectedCurve(lowerCurve, 0.0);
					string lowerShareReason = null;
					Edge lowerSharedEdge;
					if (projectedCurve == null || !this.fyq(lowerEdge, transitionFace, transition.Item3, projectedCurve, tolerances.overrunTolerance, out lowerSharedEdge, out lowerShareReason, true, lowerCurve) || lowerSharedEdge == null)
					{
						this.WriteTrace("closed existing-overrun reject: lower share " + lowerShareReason);
						return false;
					}
					// Compares summed endpoint gaps to decide whether the shared edge runs the
					// same way as the face's own lower edge.
					double sameDirection = (lowerEdge.Vertex1.Position | lowerSharedEdge.Vertex1.Position) + (lowerEdge.Vertex2.Position | lowerSharedEdge.Vertex2.Position);
					double oppositeDirection = (lowerEdge.Vertex1.Position | lowerSharedEdge.Vertex2.Position) + (lowerEdge.Vertex2.Position | lowerSharedEdge.Vertex1.Position);
					if (!transitionFace.ReplaceEdgeKnownDirection(lowerEdge, lowerSharedEdge, sameDirection <= oppositeDirection, true, tolerances.overrunTolerance * 20.0, true, null, true))
					{
						return false;
					}
					// Registers the lower edge as a tangential junction between the cylinder face
					// and the transition face.
					this.tangentialIntersectionEdges[lowerSharedEdge] = new Tuple<Face, Face>(transition.Item3, transitionFace);
					IGeoObject railObject = lowerSharedEdge.Curve3D as IGeoObject;
					if (railObject != null)
					{
						// Clears the construction and calculation marks on the rail curve and
						// marks it as a physical curved junction rail.
						BRepOperation.IxviToUnmarkConstructionOnlyRail(lowerSharedEdge.Curve3D);
						BRepOperation.IxviToUnmarkCalculationRail(lowerSharedEdge.Curve3D);
						railObject.UserData[IxviToPhysicalCurvedJunctionRailKey] = true;
						railObject.UserData["IxviTo.RoundEdges.DiscardSmallerSupportSide"] = true;
					}
					// The degenerate pole edge (length at most 10·tol, with only one face) gets
					// the transition face as its secondary side too, using a clone of the same 2D
					// curve and direction.
					foreach (Edge faceEdge in transitionFace.AllEdges)
					{
						if (faceEdge != null && faceEdge.PrimaryFace != null && faceEdge.SecondaryFace == null && faceEdge.Vertex1 != null && faceEdge.Vertex2 != null && (faceEdge.Vertex1.Position | faceEdge.Vertex2.Position) <= tolerances.overrunTolerance * 10.0)
						{
							ICurve2D secondaryCurve = faceEdge.Curve2D(transitionFace)?.Clone();
							if (secondaryCurve != null)
							{
								faceEdge.SetSecondary(transitionFace, secondaryCurve, faceEdge.Forward(transitionFace));
							}
						}
					}
					// Stores a clone of the source curve, so later changes to the edge curve do
					// not reach this entry.
					this.rawFillets[transition.Item1] = new Tuple<ICurve, Face>(transition.Item1.Curve3D.Clone(), transitionFace);
				}
				this.WriteTrace("closed existing-overrun completed transitions=" + transitions.Count.ToString());
				// Succeeds only if the transitions filled every remaining edge.
				return this.rawFillets.Count == this.edges.Length;
			}

			/// <summary>
			/// Null edges count as having a fillet, so they are never treated as open.
			/// </summary>
			internal bool IsSelectedEdgeWithoutFillet(Edge source)
			{
				return source != null && !this.rawFillets.ContainsKey(source);
			}

			/// <summary>
			/// Extends both rails past their contacts and intersects them. Candidates are scored
			/// through KeepNearestPole. On failure, the reason says why; an exception is turned
			/// into a reason instead of propagating.
			/// </summary>
			internal bool TryFindCommonRailPole(Face commonPlane, Edge firstRail, GeoPoint firstContact, Edge secondRail, GeoPoint secondContact, out GeoPoint pole, out string reason, ref OverrunToleranceScope tolerances)
			{
				CommonRailPair rails = default(CommonRailPair);
				rails.commonPlane = commonPlane;
				rails.firstContact = firstContact;
				rails.secondContact = secondContact;
				rails.firstRail = firstRail;
				rails.secondRail = secondRail;
				pole = GeoPoint.Origin;
				reason = null;
				// The extension length is max(6R, contact gap + 2R). Example: R=2 with contacts 5
				// apart gives max(12, 9) = 12.
				rails.@extension = Math.Max(Math.Abs(this.radius) * 6.0, (rails.firstContact | rails.secondContact) + Math.Abs(this.radius) * 2.0);
				ICurve firstExtended = BRepOperation.ExtendedRailCurve(rails.firstRail, rails.firstContact, rails.@extension, rails.commonPlane);
				ICurve secondExtended = BRepOperation.ExtendedRailCurve(rails.secondRail, rails.secondContact, rails.@extension, rails.commonPlane);
				if (firstExtended == null || secondExtended == null)
				{
					reason = "common rail extension failed";
					return false;
				}
				bool result;
				try
				{
					PoleSearchState search = default(PoleSearchState);
					double[] firstParameters;
					double[] secondParameters;
					GeoPoint[] points;
					Curves.Intersect(firstExtended, secondExtended, out firstParameters, out secondParameters, out points);
					// Uses the shortest of the three result arrays, so a null or short array only
					// limits the candidates.
					int count = Math.Min((points != null) ? points.Length : 0, Math.Min((firstParameters != null) ? firstParameters.Length : 0, (secondParameters != null) ? secondParameters.Length : 0));
					search.bestScore = double.MaxValue;
					search.found = false;
					search.bestPole = GeoPoint.Origin;
					for (int i = 0; i < count; i++)
					{
						GeoPoint point = points[i];
						// A candidate needs finite parameters on both curves and must lie within
						// 20·tol of the common plane.
						if (double.IsFinite(firstParameters[i]) && double.IsFinite(secondParameters[i]) && rails.commonPlane.Surface.GetDistance(point) <= tolerances.overrunTolerance * 20.0)
						{
							BRepOperation.KeepNearestPole(point, ref tolerances, ref rails, ref search);
						}
					}
					// Finds a line/circle pair in either order for the fallback below.
					Line line = firstExtended as Line;
					Ellipse ellipse = secondExtended as Ellipse;
					if (line == null || ellipse == null || !ellipse.IsCircle)
					{
						line = (secondExtended as Line);
						ellipse = (firstExtended as Ellipse);
					}
					// Fallback when no candidate was kept: solve |s + t·d − c|² = r² for t.
					// Example: s at the origin, d=(1,0), c=(3,0), r=1 gives p=−3, disc=9−8=1, and
					// points at t=2 and t=4.
					if (!search.found && line != null && ellipse != null && ellipse.IsCircle)
					{
						GeoPoint startPoint = line.StartPoint;
						GeoVector direction = line.EndPoint - startPoint;
						if (!direction.IsNullVector())
						{
							direction.Norm();
							GeoVector offset = startPoint - ellipse.Center;
							double projection = offset * direction;
							double offsetBeyondRadius = offset * offset - ellipse.Radius * ellipse.Radius;
							double discriminant = projection * projection - offsetBeyondRadius;
							// A slightly negative discriminant, down to −tol², is clamped to zero
							// and treated as a tangent touch with one repeated point.
							if (discriminant >= -tolerances.overrunTolerance * tolerances.overrunTolerance)
							{
								double root = Math.Sqrt(Math.Max(0.0, discriminant));
								BRepOperation.KeepNearestPole(startPoint + (-projection - root) * direction, ref tolerances, ref rails, ref search);
								BRepOperation.KeepNearestPole(startPoint + (-projection + root) * direction, ref tolerances, ref rails, ref search);
							}
						}
					}
					if (!search.found)
					{
						reason = "continued common rails do not intersect";
						result = false;
					}
					else
					{
						pole = search.bestPole;
						result = true;
					}
				}
				catch (Exception ex)
				{
					reason = ex.GetType().Name + ": " + ex.Message;
					result = false;
				}
				return result;
			}

			/// <summary>
			/// Requires source to already be in rawFillets, because that indexer throws otherwise.
			/// The raw curve is kept and only the face changes.
			/// </summary>
			internal void ReplaceFilletStripe(Edge source, IxviToFilletStripeData original, IxviToFilletStripeData rebuilt)
			{
				// The old rails are unregistered first, so junction data for the stripe before
				// trimming does not remain.
				this.tangentialIntersectionEdges.Remove(original.TangentRailOnSupport1);
				this.tangentialIntersectionEdges.Remove(original.TangentRailOnSupport2);
				this.filletStripes[source] = rebuilt;
				Tuple<ICurve, Face> tuple = this.rawFillets[source];
				this.rawFillets[source] = new Tuple<ICurve, Face>(tuple.Item1, rebuilt.StripeFace);
				// Each new rail is registered against its own support and the new stripe face, but
				// only when it exists.
				if (rebuilt.TangentRailOnSupport1 != null)
				{
					this.tangentialIntersectionEdges[rebuilt.TangentRailOnSupport1] = new Tuple<Face, Face>(rebuilt.Support1, rebuilt.StripeFace);
				}
				if (rebuilt.TangentRailOnSupport2 != null)
				{
					this.tangentialIntersectionEdges[rebuilt.TangentRailOnSupport2] = new Tuple<Face, Face>(rebuilt.Support2, rebuilt.StripeFace);
				}
			}

			/// <summary>
			/// Used as the neighbour filter: an edge qualifies only if it has both a raw fillet and
			/// a stripe.
			/// </summary>
			internal bool HasRawFilletAndStripe(ValueTuple<Edge, Vertex> _)
			{
				return this.rawFillets.ContainsKey(_.Item1) && this.filletStripes.ContainsKey(_.Item1);
			}

			internal bool HasNoRawFillet(Edge e)
			{
				return !this.rawFillets.ContainsKey(e);
			}

			/// <summary>
			/// Throws if the vertex has no entry in selectedVertexUseCount.
			/// </summary>
			internal bool IsSingleUseVertex(Vertex v)
			{
				return this.selectedVertexUseCount[v] == 1;
			}

			/// <summary>
			/// The wall support is the source face that is not collapsedCommonFace. Until a match
			/// is found, wall defaults to Vertex1 shifted by the wall shift, or to the origin when
			/// source is null.
			/// </summary>
			internal bool TryFindCollapsedWallContact(Edge source, GeoPoint top, GeoVector selectedWallShift, out Face wallSupport, out GeoPoint wall, ref CollapsedToleranceScope collapsed)
			{
				Face support;
				if (source?.PrimaryFace != this.collapsedCommonFace)
				{
					support = source?.PrimaryFace;
				}
				else
				{
					support = source?.SecondaryFace;
				}
				wallSupport = support;
				wall = ((source == null) ? GeoPoint.Origin : (source.Vertex1.Position + selectedWallShift));
				if (wallSupport?.Surface == null)
				{
					return false;
				}
				string[] parts = new string[8];
				parts[0] = "collapsed wall contact source=";
				parts[1] = source?.GetHashCode().ToString() ?? "null";
				parts[2] = " support=";
				parts[3] = wallSupport.Surface.GetType().Name;
				parts[4] = " top=";
				parts[5] = top.ToString();
				parts[6] = " shift=";
				parts[7] = selectedWallShift.ToString();
				this.WriteTrace(string.Concat(parts));
				// Only plane and cylinder supports are projected; any other surface returns false.
				if (!(wallSupport.Surface is CylindricalSurface) && !(wallSupport.Surface is PlaneSurface))
				{
					return false;
				}
				GeoPoint shifted = top + selectedWallShift;
				try
				{
					GeoPoint2D parameter = wallSupport.Surface.PositionOf(shifted);
					GeoPoint projected = wallSupport.Surface.PointAt(parameter);
					double distance = projected | shifted;
					this.WriteTrace("collapsed wall contact projected source=" + source.GetHashCode().ToString() + " point=" + projected.ToString() + " radius=" + distance.ToString("G17"));
					// The projected point must lie about one fillet radius from the shifted top,
					// within max(40·collapsed tolerance, 1e-4·|R|). Example: radius 5 allows at
					// least 5e-4.
					double allowed = Math.Max(collapsed.collapsedTolerance * 40.0, Math.Abs(this.radius) * 0.0001);
					if (double.IsFinite(distance) && Math.Abs(distance - Math.Abs(this.radius)) <= allowed)
					{
						wall = projected;
						return true;
					}
				}
				catch
				{
				}
				return false;
			}

			/// <summary>
			/// Tries the translated source curve first. If that fails, it trims the support-side
			/// tangent rail's 2D curve between the two wall points. It returns null when neither
			/// way fits.
			/// </summary>
			internal ICurve BuildCollapsedWallBoundary(Edge source, GeoPoint wall1, GeoPoint wall2, GeoVector selectedWallShift, ref CollapsedToleranceScope collapsed)
			{
				ICurve shifted = ((source != null && source.Curve3D != null) ? source.Curve3D.CloneModified(ModOp.Translate(selectedWallShift)) : null);
				if (shifted != null)
				{
					// Each value is the worse end gap for one orientation. Example: gaps 0.1 and 0
					// forward against 5 and 5 backward keep the forward direction.
					double forward = Math.Max(shifted.StartPoint | wall1, shifted.EndPoint | wall2);
					double backward = Math.Max(shifted.StartPoint | wall2, shifted.EndPoint | wall1);
					if (Math.Min(forward, backward) <= collapsed.collapsedTolerance * 40.0)
					{
						if (backward < forward)
						{
							shifted.Reverse();
						}
						return shifted;
					}
				}
				Face support;
				if (source?.PrimaryFace != this.collapsedCommonFace)
				{
					support = source?.PrimaryFace;
				}
				else
				{
					support = source?.SecondaryFace;
				}
				// For a support that is neither a plane nor a cylinder, the shifted curve is
				// returned even if it did not fit, and it may be null.
				if (support?.Surface != null && !(support.Surface is CylindricalSurface) && !(support.Surface is PlaneSurface))
				{
					return shifted;
				}
				IxviToFilletStripeData stripe;
				if (support?.Surface == null || !this.filletStripes.TryGetValue(source, out stripe))
				{
					this.WriteTrace("collapsed wall boundary missing support/stripe source=" + (source?.GetHashCode().ToString() ?? "null"));
					return null;
				}
				// Takes the rail on the support that is not the collapsed common face.
				Edge rail = ((stripe.Support1 == this.collapsedCommonFace) ? stripe.TangentRailOnSupport2 : stripe.TangentRailOnSupport1);
				ICurve2D railCurve2D = (rail != null) ? rail.Curve2D(support) : null;
				if (railCurve2D == null)
				{
					this.WriteTrace("collapsed wall boundary missing pcurve source=" + source.GetHashCode().ToString() + " support=" + support.Surface.GetType().Name);
					return null;
				}
				try
				{
					GeoPoint2D wall1Parameter = support.Surface.PositionOf(wall1);
					GeoPoint2D wall2Parameter = support.Surface.PositionOf(wall2);
					BoundingRect extent = railCurve2D.GetExtent();
					// Wall 1 is moved into the rail's periodic range, and wall 2 is then moved
					// next to wall 1, so the segment does not cross a seam.
					SurfaceHelper.AdjustPeriodic(support.Surface, extent, ref wall1Parameter);
					BoundingRect wall1Rect = new BoundingRect(new GeoPoint2D[] { wall1Parameter });
					SurfaceHelper.AdjustPeriodic(support.Surface, wall1Rect, ref wall2Parameter);
					ICurve2D boundary2D = null;
					if (railCurve2D is Line2D)
					{
						boundary2D = new Line2D(wall1Parameter, wall2Parameter);
					}
					else
					{
						// The trim needs both positions inside [0,1] ±1e-6 and a non-zero span. It
						// cuts in increasing order and reverses the result if wall 1 lies later.
						double wall1Position = railCurve2D.PositionOf(wall1Parameter);
						double wall2Position = railCurve2D.PositionOf(wall2Parameter);
						double eps = 1E-06;
						if (double.IsFinite(wall1Position) && double.IsFinite(wall2Position) && wall1Position >= -eps && wall1Position <= 1.0 + eps && wall2Position >= -eps && wall2Position <= 1.0 + eps && Math.Abs(wall2Position - wall1Position) > eps)
						{
							boundary2D = ((wall1Position <= wall2Position) ? railCurve2D.Trim(wall1Position, wall2Position) : railCurve2D.Trim(wall2Position, wall1Position));
							if (wall1Position > wall2Position)
							{
								boundary2D.Reverse();
							}
						}
					}
					if (boundary2D == null)
					{
						this.WriteTrace("collapsed wall boundary trim rejected source=" + source.GetHashCode().ToString() + " curve=" + railCurve2D.GetType().Name);
						return null;
					}
					ICurve boundary = new SurfaceCurve(support.Surface, boundary2D);
					// If the ends miss the walls, the curve is reversed once. It is rejected when
					// the residual still exceeds 40 times the collapsed tolerance.
					double residual = Math.Max(boundary.StartPoint | wall1, boundary.EndPoint | wall2);
					if (residual > collapsed.collapsedTolerance * 40.0)
					{
						boundary.Reverse();
						residual = Math.Max(boundary.StartPoint | wall1, boundary.EndPoint | wall2);
					}
					if (residual > collapsed.collapsedTolerance * 40.0)
					{
						this.WriteTrace("collapsed wall boundary residual rejected source=" + source.GetHashCode().ToString() + " residual=" + residual.ToString("G17"));
						return null;
					}
					return boundary;
				}
				catch (Exception ex)
				{
					this.WriteTrace("collapsed wall boundary exception source=" + source.GetHashCode().ToString() + " " + ex.GetType().Name);
				}
				return null;
			}
		}
	}
}
