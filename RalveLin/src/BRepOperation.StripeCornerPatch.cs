/*
 * Builds the blend patch for a corner where two fillet stripes meet across two live links. It
 * looks up both stripe records, gets a joint section on each stripe, and then runs the same steps
 * for each of the two links. For each link it maps the section ends onto the supports and finds
 * exact contacts on the live edge. It then builds the connector curves and the cut piece of the
 * live edge between them, and joins them into one side path with a split parameter. By default a
 * single patch is then made by gbm; other routes, chosen by environment variables, produce up to
 * three patches from gbp, or one six-sided Coons patch that is committed directly. The corner
 * context and the ThreePatchCompositeState are passed by reference to every helper, so each helper
 * reads and writes the same shared state. Every failure returns false with a short message.
 */
using System;
using System.Linq;

namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
		private sealed partial class FilletStripesState
		{
			/// <summary>
			/// Returns true when at least patch has been built; on any false return, failure
			/// explains why and the outputs keep the nulls set below.
			/// </summary>
			internal bool gbi(out GeoObject.Face patch, out GeoObject.Face additionalPatch, out GeoObject.Face thirdPatch, out string? failure, ref CornerPatchContext corner)
			{
				patch = null;
				additionalPatch = null;
				thirdPatch = null;
				failure = null;
				// Several helpers fill this state, and gbm and gbp read it later, so the stripe
				// lookups write straight into its fields.
				ThreePatchCompositeState state = default;
				if (!filletStripes.TryGetValue(corner.firstSourceEdge, out state.firstStripe) ||
					!filletStripes.TryGetValue(corner.secondSourceEdge, out state.secondStripe))
				{
					failure = "stripe record missing";
					return false;
				}
				state.firstJoint = gbb(corner.firstSourceEdge, state.firstStripe, corner.firstSection, ref corner);
				state.secondJoint = gbb(corner.secondSourceEdge, state.secondStripe, corner.secondSection, ref corner);
				// A null joint is rejected just below, so the fallback to the corner section only
				// takes effect when a joint exists but has no 3D curve.
				state.firstJointCurve = state.firstJoint?.Curve3D ?? corner.firstSection;
				state.secondJointCurve = state.secondJoint?.Curve3D ?? corner.secondSection;
				// The rest of the method indexes the links as 0 and 1, so it needs exactly two
				// links, one per side of the patch.
				if (state.firstJoint == null || state.secondJoint == null || state.firstJointCurve == null || state.secondJointCurve == null || corner.firstToSecondLinks.Count != 2)
				{
					failure = "joint sections or live links incomplete";
					return false;
				}
				state.firstSupports = new GeoObject.Face[2];
				state.secondSupports = new GeoObject.Face[2];
				Edge[]? liveEdges = new Edge[2];
				state.firstContacts = new GeoPoint[2];
				state.secondContacts = new GeoPoint[2];
				state.firstLiveContacts = new GeoPoint[2];
				state.secondLiveContacts = new GeoPoint[2];
				GeoPoint[]? liveMiddles = new GeoPoint[2];
				state.firstConnectorPCurves = new Curve2D.ICurve2D[2];
				state.secondConnectorPCurves = new Curve2D.ICurve2D[2];
				state.firstConnectorCurves = new GeoObject.ICurve[2];
				state.middleConnectorCurves = new GeoObject.ICurve[2];
				state.secondConnectorCurves = new GeoObject.ICurve[2];
				GeoObject.ICurve?[] outers = new GeoObject.ICurve[2];
				double[] splits = new double[2];
				// Each pass handles one side of the patch: support faces, contacts, connectors,
				// live-edge interval, side path and split parameter.
				for (int i = 0; i < 2; i++)
				{
					(Edge liveEdge, GeoObject.Face firstSupport, GeoObject.Face secondSupport) = corner.firstToSecondLinks[i];
					liveEdges[i] = liveEdge;
					state.firstSupports[i] = firstSupport;
					state.secondSupports[i] = secondSupport;
					WriteTrace("more-three live link side=" + i + " first=" + IxviToFaceBrief(state.firstSupports[i]) + " second=" + IxviToFaceBrief(state.secondSupports[i]) + " edge=" + cym(liveEdges[i]));
					bool compositeFirst, compositeSecond;
					if (liveEdges[i]?.Curve3D == null || state.firstSupports[i]?.Surface == null || state.secondSupports[i]?.Surface == null)
					{ failure = "live-link geometry incomplete"; return false; }
					// Each section end is mapped onto this side's support, and the opposite link's
					// matching support is passed as the extra argument (Item2 for the first
					// stripe, Item3 for the second).
					if (!gbd(state.firstJointCurve, state.firstSupports[i], corner.firstToSecondLinks[1 - i].Item2, out GeoPoint firstStationContact, out _, ref corner) ||
						!gbd(state.secondJointCurve, state.secondSupports[i], corner.firstToSecondLinks[1 - i].Item3, out GeoPoint secondStationContact, out _, ref corner))
					{ failure = "stripe section endpoint cannot be mapped to live-link support"; return false; }
					state.firstContacts[i] = firstStationContact;
					state.secondContacts[i] = secondStationContact;
					GeoPoint firstExactLiveContact, secondExactLiveContact;
					double firstLiveParameter, secondLiveParameter;
					string?failureLiveFirst = null, failureLiveSecond = null;
					Curve2D.ICurve2D? liveFirstContactUv = null;
					Curve2D.ICurve2D? liveSecondContactUv = null;
					GeoObject.ICurve? liveFirstContact3D = null;
					GeoObject.ICurve? liveSecondContact3D = null;
					firstExactLiveContact = GeoPoint.Origin;
					secondExactLiveContact = GeoPoint.Origin;
					firstLiveParameter = 0d;
					secondLiveParameter = 0d;
					// gbj is tried first because it can also return a UV curve and a 3D curve for
					// the connector. gbl is the fallback and gives only the contact and its
					// parameter.
					compositeFirst = gbj(state.firstStripe, state.firstSupports[i], state.secondSupports[i], liveEdges[i], state.firstContacts[i], out Edge? composedFirstEdge, out firstExactLiveContact, out firstLiveParameter, out liveFirstContactUv, out liveFirstContact3D, out failureLiveFirst, ref corner);
					if (!compositeFirst)
					{
						string? objective = failureLiveFirst;
						compositeFirst = gbl(state.firstStripe, state.firstSupports[i], state.secondSupports[i], liveEdges[i], state.firstContacts[i], out composedFirstEdge, out firstExactLiveContact, out firstLiveParameter, out failureLiveFirst, ref corner);
						// When both attempts fail, both messages are kept, for example "first
						// reason; parallel projection failed" if gbl left no message of its own.
						if (!compositeFirst && objective != null) failureLiveFirst = objective + "; " + (failureLiveFirst ?? "parallel projection failed");
					}
					compositeSecond = gbj(state.secondStripe, state.secondSupports[i], state.firstSupports[i], liveEdges[i], state.secondContacts[i], out Edge? composedSecondEdge, out secondExactLiveContact, out secondLiveParameter, out liveSecondContactUv, out liveSecondContact3D, out failureLiveSecond, ref corner);
					if (!compositeSecond)
					{
						string? objective = failureLiveSecond;
						compositeSecond = gbl(state.secondStripe, state.secondSupports[i], state.firstSupports[i], liveEdges[i], state.secondContacts[i], out composedSecondEdge, out secondExactLiveContact, out secondLiveParameter, out failureLiveSecond, ref corner);
						if (!compositeSecond && objective != null) failureLiveSecond = objective + "; " + (failureLiveSecond ?? "parallel projection failed");
					}
					if (!compositeFirst || !compositeSecond)
					{
						// If both sides failed, only the first stripe's message is reported.
						failure = "exact live-edge contact failed: " + (failureLiveFirst ?? failureLiveSecond ?? "unknown");
						return false;
					}
					WriteTrace("more3 side=" + i + " livePar=" + firstLiveParameter.ToString("G9") + "/" + secondLiveParameter.ToString("G9"));
					WriteTrace("more3 side=" + i + " liveGap=" + (firstExactLiveContact | secondExactLiveContact).ToString("G9"));
					WriteTrace("more3 side=" + i + " first=" + cyk(state.firstContacts[i]) + " firstExact=" + cyk(firstExactLiveContact) + " secondExact=" + cyk(secondExactLiveContact) + " second=" + cyk(state.secondContacts[i]) + " liveStart=" + cyk(liveEdges[i].Curve3D.StartPoint) + " liveEnd=" + cyk(liveEdges[i].Curve3D.EndPoint));
					var compositeLiveGap = firstExactLiveContact | secondExactLiveContact;
					// This flag only feeds the trace line further down. Example: with
					// endpointTolerance 1e-4, a gap of 3e-4 exceeds 2e-4 and counts as distinct
					// even if both parameters are equal.
					var compositeContactsDistinct = compositeLiveGap > corner.endpointTolerance * 2.0 ||
						Math.Abs(firstLiveParameter - secondLiveParameter) > 1.0e-6;
					state.firstLiveContacts[i] = firstExactLiveContact;
					state.secondLiveContacts[i] = secondExactLiveContact;
					// The live middle lies at the mean of the two live parameters, for example 0.2
					// and 0.6 give 0.4. Later it becomes the point where the side path is split.
					liveMiddles[i] = liveEdges[i].Curve3D.PointAt((firstLiveParameter + secondLiveParameter)/2d);
					// The width floor grows with the radius. For radius 1e4 the radius term is
					// 1e-5, and for small radii 5·eps applies.
					double normalizedWidthTolerance = Math.Max(Precision.eps * 5d, Math.Abs(radius) * 1.0e-9);
					// A connector whose section contact sits on its live contact would be a
					// zero-length boundary piece, so it is rejected.
					if ((state.firstLiveContacts[i] | state.firstContacts[i]) <= normalizedWidthTolerance || (state.secondLiveContacts[i] | state.secondContacts[i]) <= normalizedWidthTolerance)
					{
						failure = "composite support connector has a collapsed part";
						return false;
					}
					if (!cyo(state.firstSupports[i], state.firstContacts[i], composedFirstEdge, state.secondSupports[i], state.secondContacts[i], composedSecondEdge, liveEdges[i], firstLiveParameter, state.firstLiveContacts[i], secondLiveParameter, state.secondLiveContacts[i], out state.firstConnectorPCurves[i], out GeoObject.ICurve firstConnectorCurve, out state.secondConnectorPCurves[i], out GeoObject.ICurve secondConnectorCurve, ref corner))
					{
						failure = "split support connector construction failed";
						return false;
					}
					// Exact UV and 3D curves from gbj override the connectors from cyo, so the
					// patch boundary follows the live-edge contact exactly.
					if (liveFirstContactUv != null)
					{
						state.firstConnectorPCurves[i] = liveFirstContactUv.Clone();
						firstConnectorCurve = liveFirstContact3D?.Clone() ?? new GeoObject.SurfaceCurve(state.firstSupports[i].Surface!, state.firstConnectorPCurves[i]!.Clone());
					}
					if (liveSecondContactUv != null)
					{
						state.secondConnectorPCurves[i] = liveSecondContactUv.Clone();
						// The second connector must run from the live contact back to the section
						// contact, so its UV curve is reversed. A 3D curve built from the reversed
						// UV already runs that way, so only a cloned 3D curve is reversed again.
						state.secondConnectorPCurves[i]!.Reverse();
						secondConnectorCurve = liveSecondContact3D != null ? (GeoObject.ICurve)liveSecondContact3D.Clone() : new GeoObject.SurfaceCurve(state.secondSupports[i].Surface!, state.secondConnectorPCurves[i]!.Clone());
						if (liveSecondContact3D != null) secondConnectorCurve.Reverse();
					}
					// This enforces the chain order contact → live contact on the first support,
					// and live contact → contact on the second, each within twice the endpoint
					// tolerance.
					if ((firstConnectorCurve.StartPoint | state.firstContacts[i]) > corner.endpointTolerance*2.0 ||
						(firstConnectorCurve.EndPoint | state.firstLiveContacts[i]) > corner.endpointTolerance*2.0 ||
						(secondConnectorCurve.StartPoint | state.secondLiveContacts[i]) > corner.endpointTolerance*2.0 ||
						(secondConnectorCurve.EndPoint | state.secondContacts[i]) > corner.endpointTolerance*2.0)
					{
						failure = "exact support connector orientation mismatch";
						return false;
					}
					// The live edge is cut between the two live contacts. If the first attempt
					// comes out with the wrong direction, it is cut the other way round and
					// reversed, so middle always runs from the first live contact to the second.
					GeoObject.ICurve? middle = IxviToTrimCurveBetween(liveEdges[i].Curve3D!, state.firstLiveContacts[i], state.secondLiveContacts[i], corner.endpointTolerance);
					if (middle == null ||
						(middle.StartPoint | state.firstLiveContacts[i]) > corner.endpointTolerance*2.0 ||
						(middle.EndPoint | state.secondLiveContacts[i]) > corner.endpointTolerance*2.0)
					{
						middle = IxviToTrimCurveBetween(liveEdges[i].Curve3D!, state.secondLiveContacts[i], state.firstLiveContacts[i], corner.endpointTolerance);
						middle?.Reverse();
					}
					if (middle == null ||
						(middle.StartPoint | state.firstLiveContacts[i]) > corner.endpointTolerance*2.0 ||
						(middle.EndPoint | state.secondLiveContacts[i]) > corner.endpointTolerance*2.0)
					{
						failure = "live-edge interval between the two rail contacts could not be constructed";
						return false;
					}
					WriteTrace("more-three composite rail side=" + i + " firstSupport=" + state.firstSupports[i].Surface!.GetType().Name + " secondSupport=" + state.secondSupports[i].Surface!.GetType().Name + " liveCurve=" + liveEdges[i].Curve3D!.GetType().Name + " first=" + cyk(state.firstContacts[i]) + " firstLive=" + cyk(state.firstLiveContacts[i]) + " secondLive=" + cyk(state.secondLiveContacts[i]) + " second=" + cyk(state.secondContacts[i]) + " firstUv=" + cyl(state.firstConnectorPCurves[i]) + " secondUv=" + cyl(state.secondConnectorPCurves[i]) + " joinDots=" + cyn(firstConnectorCurve, middle).ToString("G17") + "/" + cyn(middle, secondConnectorCurve).ToString("G17") + " distinct=" + compositeContactsDistinct.ToString());
					// The side path runs first contact → first live contact → second live contact
					// → second contact, so it links the bottom boundary to the top one.
					GeoObject.Path? outer = GeoObject.Path.FromSegments(new[] { firstConnectorCurve, middle, secondConnectorCurve }, true);
					if (outer == null)
					{
						failure = "composite side path construction failed";
						return false;
					}
					outers[i] = outer;
					state.firstConnectorCurves[i] = firstConnectorCurve;
					state.middleConnectorCurves[i] = middle;
					state.secondConnectorCurves[i] = secondConnectorCurve;
					// splits[i] is the path parameter of the live middle. It must lie strictly
					// inside (1e-8, 1−1e-8), because it becomes the v coordinate where the side
					// boundary is split in UV.
					splits[i] = outer.PositionOf(liveMiddles[i]);
					if (double.IsFinite(splits[i]) == false || splits[i] <= 1.0e-8 || splits[i] >= 1.0 - 1.0e-8)
					{
						failure = "composite side split parameter is degenerate";
						return false;
					}
				}
				// Unless this variable is exactly "1" (case ignored), the corner always ends here:
				// gbm decides success alone, and the code below is not reached.
				if (!string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_FILLET_ENABLE_LEGACY_THREE_FACE_PATCH"), "1", StringComparison.OrdinalIgnoreCase))
				{
					if (gbm(out GeoObject.Face? symmetricPatch, out string? symmetricFailure, ref corner, ref state))
					{
						patch = symmetricPatch;
						additionalPatch = null;
						thirdPatch = null;
						return true;
					}
					failure = symmetricFailure;
					return false;
				}
				// The following direction vectors and UV stations are only written to the trace;
				// no result depends on them.
				GeoVector firstContactDirection = state.firstContacts[1] - state.firstContacts[0];
				GeoVector liveMiddleDirection = liveMiddles[1] - liveMiddles[0];
				GeoVector secondContactDirection = state.secondContacts[1] - state.secondContacts[0];
				for (int i = 0; i < 2; i++)
				{
					GeoPoint2D bottomStation = state.firstStripe!.StripeFace.Surface!.PositionOf(state.firstContacts[i]);
					GeoPoint2D liveStation = state.firstStripe.StripeFace.Surface.PositionOf(state.firstLiveContacts[i]);
					GeoPoint2D topLiveStation = state.secondStripe!.StripeFace.Surface!.PositionOf(state.secondLiveContacts[i]);
					GeoPoint2D topStation = state.secondStripe.StripeFace.Surface.PositionOf(state.secondContacts[i]);
					WriteTrace("more-three stripe station side=" + i + " first=" + bottomStation.ToString() + "->" + liveStation.ToString() + " second=" + topLiveStation.ToString() + "->" + topStation.ToString());
				}
				if (!firstContactDirection.IsNullVector() && !liveMiddleDirection.IsNullVector() && !secondContactDirection.IsNullVector())
				{
					firstContactDirection.Norm();
					liveMiddleDirection.Norm();
					secondContactDirection.Norm();
					WriteTrace("more-three composite span dots first-live=" + (firstContactDirection * liveMiddleDirection).ToString("G17") + " live-second=" + (liveMiddleDirection * secondContactDirection).ToString("G17") + " first-second=" + (firstContactDirection * secondContactDirection).ToString("G17"));
				}
				// The bottom and top boundaries are taken from the joint curves between the two
				// contacts, in the order of side 0 then side 1.
				state.bottom = cye(state.firstJointCurve, state.firstContacts[0], state.firstContacts[1]);
				state.top = cye(state.secondJointCurve, state.secondContacts[0], state.secondContacts[1]);
				if (state.bottom == null || state.top == null)
				{
					failure = "stripe boundary orientation failed";
					return false;
				}
				// Unless this variable is exactly "0", gbp produces up to three patches and the
				// Coons route below is skipped.
				if (!string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_FILLET_SPLIT_SYMMETRIC_COMPOSITE_PATCH"), "0", StringComparison.OrdinalIgnoreCase))
				{
					if (gbp(out GeoObject.Face? symmetricPatch, out GeoObject.Face? symmetricSecondPatch, out GeoObject.Face? symmetricThirdPatch, out string? symmetricFailure, ref corner, ref state))
					{
						patch = symmetricPatch;
						additionalPatch = symmetricSecondPatch;
						thirdPatch = symmetricThirdPatch;
						return true;
					}
					failure = symmetricFailure;
					return false;
				}
				// Coons ordering: bottom, right side = outers[1], top, left side = outers[0].
				CoonsBoundarySurface patchSurface = new CoonsBoundarySurface(state.bottom, outers[1], state.top, outers[0]);
				// The UV border walks the unit square counterclockwise. Each side is split at its
				// splits value, giving six segments, for example splits[1]=0.4 gives
				// (1,0)→(1,0.4)→(1,1).
				Curve2D.ICurve2D uvBottom = new RalveLin.Curve2D.Line2D(new GeoPoint2D(0, 0), new GeoPoint2D(1, 0));
				Curve2D.ICurve2D uvRight = new RalveLin.Curve2D.Line2D(new GeoPoint2D(1, 0), new GeoPoint2D(1, splits[1]));
				Curve2D.ICurve2D uvLiveRight = new RalveLin.Curve2D.Line2D(new GeoPoint2D(1, splits[1]), new GeoPoint2D(1, 1));
				Curve2D.ICurve2D uvTop = new RalveLin.Curve2D.Line2D(new GeoPoint2D(1, 1), new GeoPoint2D(0, 1));
				Curve2D.ICurve2D uvLiveLeft = new RalveLin.Curve2D.Line2D(new GeoPoint2D(0, 1), new GeoPoint2D(0, splits[0]));
				Curve2D.ICurve2D uvLeft = new RalveLin.Curve2D.Line2D(new GeoPoint2D(0, splits[0]), new GeoPoint2D(0, 0));
				var border = Shapes.Border.FromUnorientedList(new[] { uvBottom, uvRight, uvLiveRight, uvTop, uvLiveLeft, uvLeft }, true);
				state.completedPatch = GeoObject.Face.MakeFace(patchSurface, new Shapes.SimpleShape(border!));
				// The six edges must survive MakeFace, because the lookups below expect a separate
				// edge for each boundary piece.
				if (state.completedPatch == null || state.completedPatch.Edges.Count() != 6)
				{
					failure = "six-boundary corner patch construction failed";
					patch = null;
					return false;
				}
				state.completedPatch.CopyAttributes(state.firstStripe.StripeFace);
				// Patch edges are found by their end points: the full top and bottom connectors,
				// and the four half sides from each contact to its live middle.
				Edge? firstConnector = cyg(state.completedPatch, state.firstContacts[0], state.firstContacts[1], ref corner);
				Edge? secondConnector = cyg(state.completedPatch, state.secondContacts[0], state.secondContacts[1], ref corner);
				Edge[]? firstSplitConnector = new Edge[] { cyg(state.completedPatch, state.firstContacts[0], liveMiddles[0], ref corner), cyg(state.completedPatch, state.firstContacts[1], liveMiddles[1], ref corner) };
				Edge[]? secondSplitConnector = new Edge[] { cyg(state.completedPatch, liveMiddles[0], state.secondContacts[0], ref corner), cyg(state.completedPatch, liveMiddles[1], state.secondContacts[1], ref corner) };
				if (firstConnector == null || secondConnector == null || firstSplitConnector[0] is null || firstSplitConnector[1] is null || secondSplitConnector[0] is null || secondSplitConnector[1] is null)
				{
					failure = "six corner boundaries could not be identified";
					patch = null;
					return false;
				}
				Edge? firstStripeBoundaryEdge = null;
				Edge? secondStripeBoundaryEdge = null;
				Edge?[]? firstConnectorEdges = new Edge?[2];
				Edge?[]? secondConnectorEdges = new Edge?[2];
				// exactFailure is cleared so that any message after the calls below comes from
				// them. Because of the short-circuit, the second stripe is not tried once the
				// first has failed.
				state.exactFailure = null;
				bool firstExactOk = gbr(firstConnector, state.firstStripe.StripeFace, state.firstJoint.Curve2D(state.firstStripe.StripeFace), out firstStripeBoundaryEdge, ref corner, ref state);
				bool secondExactOk = firstExactOk && gbr(secondConnector, state.secondStripe.StripeFace, state.secondJoint.Curve2D(state.secondStripe.StripeFace), out secondStripeBoundaryEdge, ref corner, ref state);
				if (!firstExactOk || !secondExactOk)
				{
					failure = "exact stripe boundary failed: " + state.exactFailure;
					patch = null;
					return false;
				}
				for (int i = 0; i < 2; i++)
				{
					// Each split side edge is made exact against its own support face and the
					// connector UV curve found in the first loop.
					bool firstConnectorOk = gbr(firstSplitConnector[i], state.firstSupports[i], state.firstConnectorPCurves[i], out firstConnectorEdges[i], ref corner, ref state);
					bool secondConnectorOk = firstConnectorOk && gbr(secondSplitConnector[i], state.secondSupports[i], state.secondConnectorPCurves[i], out secondConnectorEdges[i], ref corner, ref state);
					if (!firstConnectorOk || !secondConnectorOk)
					{
						failure = "exact split support boundary failed: " + state.exactFailure;
						patch = null;
						return false;
					}
				}
				// The stripe sections are replaced one after the other. If the second fails, the
				// first replacement is undone by calling cyi again with the two edges swapped, so
				// neither stripe is left half changed.
				bool firstGbs = cyi(state.firstStripe.StripeFace, state.firstJoint, firstStripeBoundaryEdge, ref corner);
				if (!firstGbs) { failure = "first stripe section replacement failed"; patch = null; return false; }
				bool secondGbs = cyi(state.secondStripe.StripeFace, state.secondJoint, secondStripeBoundaryEdge, ref corner);
				if (!secondGbs) { cyi(state.firstStripe.StripeFace, firstStripeBoundaryEdge, state.firstJoint, ref corner); failure = "second stripe section replacement failed"; patch = null; return false; }
				// From here on nothing can fail. The updated stripes are written back under both
				// source edges.
				patch = state.completedPatch;
				cyd(state.firstStripe, state.firstJoint, firstStripeBoundaryEdge);
				cyd(state.secondStripe, state.secondJoint, secondStripeBoundaryEdge);
				filletStripes[corner.firstSourceEdge] = state.firstStripe;
				filletStripes[corner.secondSourceEdge] = state.secondStripe;
				// rawFillets entries are only replaced when they already exist. The stored curve
				// is kept and the face is swapped for the stripe face.
				if (rawFillets.TryGetValue(corner.firstSourceEdge, out Tuple<GeoObject.ICurve, GeoObject.Face>? rFirst)) rawFillets[corner.firstSourceEdge] = new Tuple<GeoObject.ICurve, GeoObject.Face>(rFirst.Item1, state.firstStripe.StripeFace);
				if (rawFillets.TryGetValue(corner.secondSourceEdge, out Tuple<GeoObject.ICurve, GeoObject.Face>? rSecond)) rawFillets[corner.secondSourceEdge] = new Tuple<GeoObject.ICurve, GeoObject.Face>(rSecond.Item1, state.secondStripe.StripeFace);
				// Each of the four split connector edges is recorded with its support face and the
				// new patch as the two faces that meet along it.
				for (int i = 0; i < 2; i++)
				{
					tangentialIntersectionEdges[firstConnectorEdges[i]] = new Tuple<GeoObject.Face, GeoObject.Face>(state.firstSupports[i], patch);
					tangentialIntersectionEdges[secondConnectorEdges[i]] = new Tuple<GeoObject.Face, GeoObject.Face>(state.secondSupports[i], patch);
				}
				WriteTrace("more-three symmetric composite corner committed patch=" + patch.GetHashCode().ToString() +
					" edges=" + patch.AllEdges.Length.ToString() +
					" stripes=" + state.firstStripe.StripeFace.GetHashCode().ToString() + "/" + state.secondStripe.StripeFace.GetHashCode().ToString() +
					" raw=" + (rawFillets.TryGetValue(corner.firstSourceEdge, out var rawFirst) ? rawFirst.Item2.GetHashCode().ToString() : "none") + "/" + (rawFillets.TryGetValue(corner.secondSourceEdge, out var rawSecond) ? rawSecond.Item2.GetHashCode().ToString() : "none"));
				return true;
			}
		}
	}
}
