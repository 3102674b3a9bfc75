/*
 * Replaces the sharp vertical corner edge of a planar solid whose top corner is already rounded by
 * two equal top cylinders with a new vertical cylinder of the requested radius, plus a triangular
 * patch where it meets the old cylinders. The method checks the local topology, computes the
 * tangent points and arcs, and relabels every surviving or new boundary curve by a string key. It
 * then rebuilds each face's loops from those labels, creates one shared edge per label, and
 * assembles a new shell. A candidate is returned only if its face, edge, surface-type, volume and
 * strict validity checks pass; every rejection returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin {
	public partial class BRepOperation : OctTree<BRepItem> {
		/// <summary>
		/// Accepts one selected line edge, or that line plus the corner ellipse where the two top
		/// cylinders meet. Returns a new shell and leaves toRound unchanged; null means the local
		/// pattern was not recognised or the rebuilt candidate failed a check.
		/// </summary>
		private static GeoObject.Shell TryRoundExistingTopFilletCornerVerticalLocally(GeoObject.Shell toRound, Edge[] edges, double radius) {
			BoundaryFilletTopCornerVerticalContext context = new BoundaryFilletTopCornerVerticalContext {
				radius = radius
			};
			bool trace()
				=> string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_VERTICAL_CORNER"), "1", StringComparison.OrdinalIgnoreCase);
			// A candidate edge must be a straight line with both vertices, lying between two
			// different planar faces.
			bool finiteLine(Edge? edge)
				=> edge != null
				&& edge.Curve3D is GeoObject.Line
				&& edge.Vertex1 != null
				&& edge.Vertex2 != null
				&& edge.PrimaryFace != null
				&& edge.SecondaryFace != null
				&& edge.PrimaryFace != edge.SecondaryFace
				&& edge.PrimaryFace.Surface is GeoObject.PlaneSurface
				&& edge.SecondaryFace.Surface is GeoObject.PlaneSurface;
			// Writes the reason to the trace and returns null, so each rejection below is one
			// line.
			GeoObject.Shell? fail(string reason) {
				context.writeTrace($"fillet vertical corner rejected: {reason}");
				return null;
			}
			// These early rejections happen before the trace flag is read and give no message; a
			// radius at or below Precision.eps counts as zero.
			if (toRound == null || edges == null || edges.Length < 1 || edges.Length > 2 || context.radius <= Precision.eps || toRound.Faces == null)
				return null;
			context.trace = trace();
			// Exactly one selected edge may be such a line; with two lines selected, or none, the
			// call is rejected.
			Edge[] selectedLines = edges.Where(finiteLine).ToArray();
			if (selectedLines.Length != 1)
				return fail("selected edge is not one finite line");
			context.selected = selectedLines[0];
			context.selectedFaces = new[] { context.selected.PrimaryFace, context.selected.SecondaryFace };
			if (context.selectedFaces == null || context.selectedFaces.Length != 2 || context.selectedFaces[0] == context.selectedFaces[1] || context.selectedFaces.Any(face => face == null || !(face.Surface is GeoObject.PlaneSurface)))
				return fail("selected edge is not shared by two unperforated planes");
			// Both tolerances scale with the radius but have a floor: for radius 2, the first is
			// max(2e-6, 1000·eps) and the second max(2e-7, 100·eps).
			double componentTolerance = Math.Max(context.radius * 1.0e-6, Precision.eps * 1000.0);
			context.pointTolerance = Math.Max(context.radius * 1.0e-7, Precision.eps * 100.0);
			context.sourceEdges = toRound.Edges;
			context.sourceFaces = toRound.Faces;
			// Faces meeting each end of the selected edge decide which end is the top, where the
			// existing cylinders are.
			HashSet<GeoObject.Face> firstFaces = context.facesUsingVertex(context.selected.Vertex1);
			HashSet<GeoObject.Face> secondFaces = context.facesUsingVertex(context.selected.Vertex2);
			GeoObject.Face[] firstCylinders = firstFaces.Where(face => face.Surface is GeoObject.CylindricalSurface).ToArray();
			GeoObject.Face[] secondCylinders = secondFaces.Where(face => face.Surface is GeoObject.CylindricalSurface).ToArray();
			GeoPoint otherEndpoint(Edge edge, Vertex vertex) {
				if (edge.Vertex1 == vertex)
					return edge.Vertex2.Position;
				if (edge.Vertex2 == vertex)
					return edge.Vertex1.Position;
				return GeoPoint.Invalid;
			}
			GeoObject.ICurve? cloneCurve(GeoObject.ICurve? curve)
				=> curve?.Clone();
			GeoObject.Line? shortenedLine(Edge source, GeoPoint replacement, Vertex replacedVertex) {
				GeoPoint other = otherEndpoint(source, replacedVertex);
				if (!other.IsValid)
					return null;
				return GeoObject.Line.TwoPoints(replacement, other);
			}
			// The top end must touch exactly two cylinder faces and the other end none; if both or
			// neither end qualify, the pattern is ambiguous and is rejected.
			if (firstCylinders.Length == 2 && secondCylinders.Length == 0) {
				context.topVertex = context.selected.Vertex1;
				context.bottomVertex = context.selected.Vertex2;
				context.incidentCylinders = firstCylinders;
			} else if (secondCylinders.Length == 2 && firstCylinders.Length == 0) {
				context.topVertex = context.selected.Vertex2;
				context.bottomVertex = context.selected.Vertex1;
				context.incidentCylinders = secondCylinders;
			} else {
				return fail("selected edge does not terminate at exactly two top fillet cylinders");
			}
			GeoPoint top = context.topVertex.Position, bottom = context.bottomVertex.Position;
			// The unit vector from bottom to top becomes context.up; the side directions must be
			// perpendicular to it, and it is the axis of the new cylinder.
			GeoVector upVector = top - bottom;
			double height = upVector.Length;
			if (height <= context.pointTolerance)
				return fail("selected edge has no vertical span");
			upVector.Norm();
			context.up = upVector;
			// Exactly one face at the bottom vertex must pass isBottomFace; its loop later gets
			// the new bottom arc.
			GeoObject.Face[] bottomFaces = context.facesUsingVertex(context.bottomVertex).Where(context.isBottomFace).ToArray();
			if (bottomFaces.Length != 1)
				return fail("one planar bottom face was not found");
			context.bottomFace = bottomFaces[0];
			context.sideFaces = new GeoObject.Face[2];
			context.cylinderFaces = new GeoObject.Face[2];
			Edge[] sideRails = new Edge[2], bottomRails = new Edge[2];
			GeoVector[] sideDirections = new GeoVector[2];
			// For each of the two faces at the selected edge, find the rail it shares with a top
			// cylinder and its rail on the bottom face. The rail's other face is taken as that
			// side's cylinder.
			for (int index = 0; index < 2; ++index) {
				context.sideFaces[index] = context.selectedFaces[index];
				List<Edge> rails = context.sourceEdges.Where(edge => context.isVerticalRailForSide(edge, index)).ToList();
				if (rails.Count != 1)
					return fail("one side/cylinder lower rail was not found");
				sideRails[index] = rails[0];
				context.cylinderFaces[index] = GetOtherFace(sideRails[index], context.sideFaces[index]);
				List<Edge> connected = context.sourceEdges.Where(edge => context.isBottomRailForSide(edge, index)).ToList();
				if (connected.Count != 1)
					return fail("one side/bottom rail was not found");
				bottomRails[index] = connected[0];
				// Each rail's far end gives a direction away from the corner: from the top vertex
				// for the side rail, from the bottom vertex for the bottom rail.
				GeoPoint outerSide = otherEndpoint(sideRails[index], context.topVertex);
				GeoPoint outerBottom = otherEndpoint(bottomRails[index], context.bottomVertex);
				if (!outerSide.IsValid || !outerBottom.IsValid)
					return fail("side rail endpoint is invalid");
				GeoVector sideDirection = outerSide - top;
				GeoVector railDirection = outerBottom - bottom;
				if (sideDirection.IsNullVector() || railDirection.IsNullVector())
					return fail("side rail is degenerate");
				sideDirection.Norm();
				railDirection.Norm();
				// A dot product of at least 0.9999999 makes the two rails parallel, and |dot with
				// up| ≤ 1e-7 makes them horizontal, so each side is a prism face swept along up.
				if (sideDirection * railDirection < 0.9999999 || Math.Abs(sideDirection * context.up) > 1.0e-7)
					return fail("side and bottom rails do not share one prism direction");
				sideDirections[index] = sideDirection;
			}
			// The two cylinders found through the rails must be different and must both be among
			// the cylinders at the top vertex.
			if (context.cylinderFaces[0] == context.cylinderFaces[1] || !context.incidentCylinders.Contains(context.cylinderFaces[0]) || !context.incidentCylinders.Contains(context.cylinderFaces[1]))
				return fail("two distinct existing top cylinders were not paired to the sides");
			if (!(context.cylinderFaces[0].Surface is GeoObject.ICylinder oldCylinder) || !(context.cylinderFaces[1].Surface is GeoObject.ICylinder otherCylinder))
				return fail("existing top surfaces are not analytic cylinders");
			double existingRadius = oldCylinder.Radius;
			// Both cylinders must have the same radius, within a relative 1e-7 or the point
			// tolerance; existingRadius is later used to bound the removed volume.
			if (existingRadius <= Precision.eps || Math.Abs(otherCylinder.Radius - existingRadius) > Math.Max(existingRadius * 1.0e-7, context.pointTolerance))
				return fail("existing top cylinders do not have one radius");
			// Exactly one source edge may be the ellipse between the two cylinders; its far end
			// from the top vertex is the corner apex.
			Edge[] cornerCandidates = context.sourceEdges.Where(context.isExistingCylinderCylinderCorner).ToArray();
			if (cornerCandidates.Length != 1 || !(cornerCandidates[0].Curve3D is GeoObject.Ellipse cornerArc))
				return fail("existing cylinder/cylinder corner ellipse was not found");
			context.oldCorner = cornerCandidates[0];
			// A second selected edge is accepted only if it is this ellipse; it is then removed
			// with the corner and not rounded on its own.
			if (edges.Any(edge => edge != context.selected && edge != context.oldCorner))
				return fail("additional selected edge is not the terminating corner ellipse");
			if (edges.Length == 2)
				context.writeTrace("ignored redundant terminating cylinder/cylinder ellipse");
			GeoPoint apex = otherEndpoint(context.oldCorner, context.topVertex);
			if (!apex.IsValid || (apex | top) <= context.pointTolerance)
				return fail("existing top corner apex is invalid");
			// The cosine is clamped to [-1, 1] against rounding. sineHalf is sqrt(1 − cos²), the
			// sine of the full angle between the two side directions.
			double cosine = sideDirections[0] * sideDirections[1];
			cosine = Math.Max(-1.0, Math.Min(1.0, cosine));
			double sineHalf = Math.Sqrt(Math.Max(0.0, 1.0 - cosine * cosine));
			if (sineHalf <= 1.0e-7 || cosine <= -0.9999999)
				return fail("side corner angle is degenerate");
			// Distance from the corner to each tangent point, r·(1+cos)/sin = r/tan(θ/2). For a
			// 90° corner, cos = 0 and sin = 1, so the tangent distance equals r.
			double tangent = context.radius * (1.0 + cosine) / sineHalf;
			if (!double.IsFinite(tangent) || tangent <= context.pointTolerance)
				return fail("vertical fillet tangent distance is invalid");
			for (int index = 0; index < 2; ++index) {
				// Each rail must be longer than the tangent distance; otherwise the new tangent
				// point would lie on or past the rail's far end.
				if (sideRails[index].Curve3D.Length <= tangent + context.pointTolerance || bottomRails[index].Curve3D.Length <= tangent + context.pointTolerance)
					return fail("requested radius consumes an adjacent side rail");
			}
			GeoPoint[] sideCenters = new GeoPoint[2];
			GeoPoint[] bottomTangents = new GeoPoint[2];
			for (int index = 0; index < 2; ++index) {
				// Tangent points lie the same distance along each side at the top and at the
				// bottom, so the vertical fillet is a straight prism.
				sideCenters[index] = top + tangent * sideDirections[index];
				bottomTangents[index] = bottom + tangent * sideDirections[index];
			}
			// Removes from side 1 its component along side 0, leaving the direction in side 0's
			// plane that points toward side 1. Stepping r along it from side 0's tangent point
			// reaches the fillet axis.
			GeoVector inward = sideDirections[1] - cosine * sideDirections[0];
			if (inward.IsNullVector())
				return fail("corner inward direction is null");
			inward.Norm();
			GeoPoint cylinderCenter = sideCenters[0] + context.radius * inward;
			GeoVector apexVector = cylinderCenter - top;
			// The bottom centre is the top centre shifted by the same offset from the bottom
			// vertex, so the axis is parallel to the selected edge.
			GeoPoint bottomCenter = bottom + apexVector;
			// The centre must also be r from side 1's tangent point, within ten point tolerances;
			// otherwise the two sides do not give one circle.
			if (Math.Abs((sideCenters[1] | cylinderCenter) - context.radius) > context.pointTolerance * 10.0)
				return fail("vertical cylinder center is inconsistent with the second side");
			// Both arcs must start at the same parameter so that the cylinder built from the
			// bottom arc carries the top arc at matching positions.
			GeoObject.Ellipse? bottomArc = context.makeCornerArc(bottomCenter, bottomTangents[0], bottomTangents[1], out GeoVector bottomAxis, out double bottomStartParam);
			GeoObject.Ellipse? topArc = context.makeCornerArc(cylinderCenter, sideCenters[0], sideCenters[1], out GeoVector topAxis, out double topStartParam);
			if (bottomArc == null || topArc == null || Math.Abs(bottomStartParam - topStartParam) > 1.0e-7)
				return fail("vertical cylinder end arcs could not be constructed");
			GeoObject.CylindricalSurface newCylinder = new(bottomCenter, bottomTangents[0] - bottomCenter, bottomAxis, context.up);
			GeoObject.Ellipse[] osculatingArcs = new GeoObject.Ellipse[2];
			// Each quarter ellipse runs from a side tangent point (parameter 0) to the apex (π/2),
			// centred on the old corner ellipse's centre. This needs the two axes to be
			// perpendicular within a tolerance scaled by the longer axis.
			GeoVector apexAxis = apex - cornerArc.Center;
			if (apexAxis.IsNullVector())
				return fail("top corner apex axis is null");
			for (int index = 0; index < 2; ++index) {
				GeoVector boundaryAxis = sideCenters[index] - cornerArc.Center;
				if (boundaryAxis.IsNullVector() || Math.Abs(boundaryAxis * apexAxis) > context.pointTolerance * Math.Max(boundaryAxis.Length, apexAxis.Length))
					return fail("corner patch ellipse axes are invalid");
				GeoObject.Ellipse arc = GeoObject.Ellipse.Construct();
				arc.SetEllipseArcCenterAxis(cornerArc.Center, boundaryAxis, apexAxis, 0, Math.PI / 2.0);
				// Each endpoint must hit its intended point within the point tolerance, or the
				// patch boundary would not close.
				if ((arc.StartPoint | sideCenters[index]) > context.pointTolerance || (arc.EndPoint | apex) > context.pointTolerance)
					return fail("corner patch ellipse endpoints are invalid");
				osculatingArcs[index] = arc;
			}
			// Every new curve must lie on the surface it will bound; the quarter arcs lie on the
			// old cylinders and the end arcs on the new one.
			if (!context.isOnSurface(osculatingArcs[0], context.cylinderFaces[0].Surface) || !context.isOnSurface(osculatingArcs[1], context.cylinderFaces[1].Surface) || !context.isOnSurface(topArc, newCylinder) || !context.isOnSurface(bottomArc, newCylinder))
				return fail("one exact corner boundary is not on its support surface");
			GeoPoint patchSample = topArc.PointAt(0.5);
			// The side face's normal at its tangent point, dotted with the radial step from the
			// new axis, gives materialSense: +1 or −1 for which side holds material. Zero cannot
			// orient the new faces and is rejected.
			GeoVector radialSide = context.sideFaces[0].Surface.GetNormal(context.sideFaces[0].Surface.PositionOf(sideCenters[0]));
			double materialSense = Math.Sign(radialSide * (sideCenters[0] - cylinderCenter));
			if (materialSense == 0.0)
				return fail("corner material side is ambiguous");
			GeoVector materialThickness = materialSense * (patchSample - cylinderCenter);
			// If the new cylinder's normal at the top arc's midpoint points against the
			// material-signed radial vector, the surface is flipped.
			GeoVector newRadialNormal = newCylinder.GetNormal(newCylinder.PositionOf(patchSample));
			if (newRadialNormal * materialThickness < 0.0)
				newCylinder.ReverseOrientation();
			TriangularBoundarySurface cornerSurface = new(topArc, osculatingArcs[1], osculatingArcs[0], newCylinder, context.cylinderFaces[1].Surface, context.cylinderFaces[0].Surface, true);
			// The cross product of the top arc and the first quarter arc at their starts is a
			// normal witness for the corner patch; a negative dot with the signed radial flips the
			// patch.
			GeoVector newSideTangentWitness = topArc.DirectionAt(0.0) ^ osculatingArcs[0].DirectionAt(0.0);
			GeoVector cornerRadialThickness = materialSense * (sideCenters[0] - cylinderCenter);
			context.writeTrace($"orientation verticalDot={newRadialNormal * materialThickness:G17} cornerDot={newSideTangentWitness * cornerRadialThickness:G17}");
			if (newSideTangentWitness * cornerRadialThickness < 0.0)
				cornerSurface.ReverseOrientation();
			GeoObject.Line[] sideLines = new GeoObject.Line[2], bottomLines = new GeoObject.Line[2], newSideLines = new GeoObject.Line[2];
			for (int index = 0; index < 2; ++index) {
				// Side and bottom rails keep their far endpoints and now end at the tangent
				// points; the new vertical lines V join matching bottom and top tangent points.
				sideLines[index] = shortenedLine(sideRails[index], sideCenters[index], context.topVertex);
				bottomLines[index] = shortenedLine(bottomRails[index], bottomTangents[index], context.bottomVertex);
				newSideLines[index] = GeoObject.Line.TwoPoints(bottomTangents[index], sideCenters[index]);
				if (sideLines[index] == null || bottomLines[index] == null)
					return fail("one shortened side boundary could not be built");
			}
			// Unchanged edges are labelled "O" plus their source index, so labels are unique and
			// can be traced back to source edges.
			Dictionary<Edge, int> originalIndices = [];
			for (int index = 0; index < context.sourceEdges.Length; ++index)
				originalIndices[context.sourceEdges[index]] = index;
			// Six source edges are replaced; every other edge with a curve is copied under its "O"
			// label.
			HashSet<Edge> replacedEdges = new() { context.selected, context.oldCorner, sideRails[0], sideRails[1], bottomRails[0], bottomRails[1] };
			context.boundaryCurves = [];
			foreach (Edge edge in context.sourceEdges) {
				if (edge == null || replacedEdges.Contains(edge))
					continue;
				if (edge.Curve3D == null)
					return fail("an unaffected source edge has no 3d curve");
				context.boundaryCurves["O" + originalIndices[edge].ToString()] = cloneCurve(edge.Curve3D);
			}
			// New labels: L side rails, B bottom rails, V vertical lines, P quarter arcs, AB
			// bottom arc and AT top arc.
			for (int index = 0; index < 2; ++index) {
				context.boundaryCurves["L" + index.ToString()] = sideLines[index];
				context.boundaryCurves["B" + index.ToString()] = bottomLines[index];
				context.boundaryCurves["V" + index.ToString()] = newSideLines[index];
				context.boundaryCurves["P" + index.ToString()] = osculatingArcs[index];
			}
			context.boundaryCurves["AB"] = bottomArc;
			context.boundaryCurves["AT"] = topArc;
			// Source faces keep their indices; the new cylinder and corner patch are appended as
			// the last two faces.
			int newCylinderFaceIndex = context.sourceFaces.Length;
			int newCornerFaceIndex = context.sourceFaces.Length + 1;
			int resultFaceCount = context.sourceFaces.Length + 2;
			context.resultFaces = new GeoObject.Face[resultFaceCount];
			context.resultSurfaces = new GeoObject.ISurface[resultFaceCount];
			GeoObject.Face[] sourceForResult = new GeoObject.Face[resultFaceCount];
			context.faceLoops = new List<(string, bool)>[resultFaceCount];
			var resultLoopSizes = new List<int>[resultFaceCount];
			context.facePCurves = new Curve2D.ICurve2D[resultFaceCount][];
			Edge[][] resultEdges = new Edge[resultFaceCount][];
			for (int faceIndex = 0; faceIndex < context.sourceFaces.Length; ++faceIndex) {
				GeoObject.Face sourceFace = context.sourceFaces[faceIndex];
				if (sourceFace == null)
					return fail("source face is missing");
				context.resultFaces[faceIndex] = GeoObject.Face.Construct();
				context.resultSurfaces[faceIndex] = sourceFace.Surface.Clone();
				sourceForResult[faceIndex] = sourceFace;
				context.faceLoops[faceIndex] = [];
				resultLoopSizes[faceIndex] = [];
				// Loops are visited outline first, then holes in order; each face's labels are
				// concatenated into faceLoops, with loop lengths kept separately in
				// resultLoopSizes.
				foreach (Edge[] loopEdges in new[] { sourceFace.OutlineEdges }.Concat(Enumerable.Range(0, sourceFace.HoleCount).Select(sourceFace.HoleEdges))) {
					List<string> seenLabels = [];
					var resultLoop = new List<(string Label, bool Forward)>();
					foreach (Edge edge in loopEdges) {
						string? label = null;
						// The selected edge becomes V0 or V1 only on its own side face, and the
						// old corner ellipse becomes P0 or P1 only on its own cylinder. On any
						// other face the label stays null and the edge is dropped from that loop.
						if (edge == context.selected) {
							if (sourceFace == context.sideFaces[0])
								label = "V0";
							else if (sourceFace == context.sideFaces[1])
								label = "V1";
						} else if (edge == sideRails[0])
							label = "L0";
						else if (edge == sideRails[1])
							label = "L1";
						else if (edge == bottomRails[0])
							label = "B0";
						else if (edge == bottomRails[1])
							label = "B1";
						else if (edge == context.oldCorner) {
							if (sourceFace == context.cylinderFaces[0])
								label = "P0";
							else if (sourceFace == context.cylinderFaces[1])
								label = "P1";
						} else if (originalIndices.TryGetValue(edge, out int originalIndex))
							label = "O" + originalIndex.ToString();
						// A label already used in this loop is skipped, so each boundary appears
						// at most once per loop.
						if (label == null || seenLabels.Contains(label))
							continue;
						seenLabels.Add(label);
						GeoObject.ICurve boundary = context.boundaryCurves[label];
						// The new curve may run the other way from the old edge's curve; endpoint
						// distances decide which. Forward is traversalForward XOR boundarySame:
						// for example, a forward traversal over a reversed new curve becomes
						// backward.
						double directDistance = (boundary.StartPoint | edge.Curve3D.StartPoint) + (boundary.EndPoint | edge.Curve3D.EndPoint);
						double reversedDistance = (boundary.EndPoint | edge.Curve3D.StartPoint) + (boundary.StartPoint | edge.Curve3D.EndPoint);
						bool boundarySame = reversedDistance < directDistance;
						bool traversalForward = edge.Forward(sourceFace);
						resultLoop.Add((label, !(traversalForward == boundarySame)));
					}
					// On the bottom face the two shortened bottom rails become adjacent in the
					// loop; the new bottom arc is inserted between them to close the gap.
					if (sourceFace == context.bottomFace && loopEdges.Contains(bottomRails[0])) {
						int index = resultLoop.FindIndex(item => item.Label == "B0");
						if (index < 0)
							return fail("bottom corner wire is missing");
						// Indexing is cyclic, so B0 as the last item followed by B1 as the first
						// still counts as adjacent; otherwise the pair in B1→B0 order is tried.
						if (resultLoop[(index + 1) % resultLoop.Count].Label != "B1")
							index = resultLoop.FindIndex(item => item.Label == "B1");
						if (index < 0 || resultLoop[(index + 1) % resultLoop.Count].Label != (resultLoop[index].Label == "B0" ? "B1" : "B0"))
							return fail("bottom corner boundaries are not adjacent on one wire");
						var exitingSmallEleven = resultLoop[index];
						GeoObject.ICurve smallElevenCurve = context.boundaryCurves[exitingSmallEleven.Label];
						GeoPoint smallElevenExit = exitingSmallEleven.Forward ? smallElevenCurve.EndPoint : smallElevenCurve.StartPoint;
						// The arc runs forward when its start is nearer to where the preceding
						// rail exits, so the loop stays connected.
						bool forwardCirculeeOne = (smallElevenExit | bottomArc.StartPoint) < (smallElevenExit | bottomArc.EndPoint);
						resultLoop.Insert(index + 1, ("AB", forwardCirculeeOne));
					}
					resultLoopSizes[faceIndex].Add(resultLoop.Count);
					context.faceLoops[faceIndex].AddRange(resultLoop);
				}
			}
			context.resultFaces[newCylinderFaceIndex] = GeoObject.Face.Construct();
			context.resultSurfaces[newCylinderFaceIndex] = newCylinder;
			sourceForResult[newCylinderFaceIndex] = context.sideFaces[0];
			// orderedBoundaryLoop returns null when the listed boundaries do not close, which is
			// tested just below.
			context.faceLoops[newCylinderFaceIndex] = context.orderedBoundaryLoop(["AB", "V0", "AT", "V1"]);
			context.resultFaces[newCornerFaceIndex] = GeoObject.Face.Construct();
			context.resultSurfaces[newCornerFaceIndex] = cornerSurface;
			// sourceForResult only chooses whose attributes each new face copies: side face 0 for
			// the cylinder, cylinder face 0 for the corner patch.
			sourceForResult[newCornerFaceIndex] = context.cylinderFaces[0];
			context.faceLoops[newCornerFaceIndex] = context.orderedBoundaryLoop(["AT", "P0", "P1"]);
			if (context.faceLoops[newCylinderFaceIndex] == null || context.faceLoops[newCornerFaceIndex] == null)
				return fail("new vertical-cylinder or point-corner boundary does not close");
			for (int faceIndex = 0; faceIndex < resultFaceCount; ++faceIndex) {
				// The two new faces have no recorded loop sizes, so their whole label list forms a
				// single outline loop.
				if (resultLoopSizes[faceIndex] == null)
					resultLoopSizes[faceIndex] = [context.faceLoops[faceIndex].Count];
				context.facePCurves[faceIndex] = new Curve2D.ICurve2D[context.faceLoops[faceIndex].Count];
				int offset = 0;
				for (int loopIndex = 0; loopIndex < resultLoopSizes[faceIndex].Count; ++loopIndex) {
					int loopLength = resultLoopSizes[faceIndex][loopIndex];
					// Each loop's pcurves are built from its offset into the face's label list;
					// the flag is true for every loop after the first, which later become holes.
					if (!context.buildPCurves(faceIndex, offset, loopLength, loopIndex > 0, true))
						return fail("face pcurve construction failed index=" + faceIndex.ToString());
					offset += loopLength;
				}
				resultEdges[faceIndex] = new Edge[context.faceLoops[faceIndex].Count];
			}
			// Records every face and loop position that uses each label, so the two uses of one
			// boundary can be joined into one edge.
			Dictionary<string, List<(int face, int loopEdge)>> owners = [];
			for (int faceIndex = 0; faceIndex < resultFaceCount; ++faceIndex) for (int loopEdge = 0; loopEdge < context.faceLoops[faceIndex].Count; ++loopEdge) {
					string label = context.faceLoops[faceIndex][loopEdge].Label;
					if (!owners.TryGetValue(label, out List<(int face, int loopEdge)>? faceUses)) {
						faceUses = [];
						owners[label] = faceUses;
					}
					faceUses.Add((faceIndex, loopEdge));
				}
			foreach (var boundaryOwner in context.boundaryCurves) {
				// A closed shell needs each boundary in exactly two face loops; any other count is
				// rejected.
				if (!owners.TryGetValue(boundaryOwner.Key, out List<(int face, int loopEdge)>? faceUses) || faceUses.Count != 2)
					return fail("boundary does not have exactly two owners " + boundaryOwner.Key);
				var first = faceUses[0];
				var second = faceUses[1];
				// One edge per label, with a copy of the 3D curve and each face's pcurve and
				// direction; both loop slots refer to the same edge object.
				Edge edge = new(context.resultFaces[first.face], cloneCurve(boundaryOwner.Value), context.resultFaces[first.face], context.facePCurves[first.face][first.loopEdge], context.faceLoops[first.face][first.loopEdge].Forward, context.resultFaces[second.face], context.facePCurves[second.face][second.loopEdge], context.faceLoops[second.face][second.loopEdge].Forward);
				resultEdges[first.face][first.loopEdge] = edge;
				resultEdges[second.face][second.loopEdge] = edge;
			}
			for (int faceIndex = 0; faceIndex < resultFaceCount; ++faceIndex) {
				try {
					// The first recorded size is the outline; later sizes are cut from the edge
					// list in order as holes.
					int count = resultLoopSizes[faceIndex][0];
					var holes = new List<Edge[]>();
					foreach (int size in resultLoopSizes[faceIndex].Skip(1)) {
						holes.Add(resultEdges[faceIndex].Skip(count).Take(size).ToArray());
						count += size;
					}
					context.resultFaces[faceIndex].Set(context.resultSurfaces[faceIndex], resultEdges[faceIndex].Take(resultLoopSizes[faceIndex][0]).ToArray(), holes.ToArray(), false, true);
					context.resultFaces[faceIndex].CopyAttributes(sourceForResult[faceIndex]);
				} catch {
					return fail("face finalization failed index=" + faceIndex.ToString());
				}
			}
			GeoObject.Shell repairedShell = GeoObject.Shell.Construct();
			repairedShell.SetFaces(context.resultFaces);
			repairedShell.CopyAttributes(toRound);
			try {
				repairedShell.RecalcVertices();
				// Six edges are removed and ten labels added (L, B, V and P pairs, AB, AT), giving
				// a net gain of four edges. Two faces are added, and the shell must be closed with
				// no open edges.
				int expectedEdges = context.sourceEdges.Length + 4;
				if (repairedShell.Faces.Length != context.sourceFaces.Length + 2 || repairedShell.Edges.Length != expectedEdges || repairedShell.OpenEdges.Length != 0 || !repairedShell.IsClosed || !repairedShell.CheckConsistency())
					return fail("candidate topology mismatch faces=" + repairedShell.Faces.Length.ToString() + " edges=" + repairedShell.Edges.Length.ToString() + " open=" + repairedShell.OpenEdges.Length.ToString());
				// Plane count is unchanged, while cylinder and triangular-patch counts each grow
				// by exactly one.
				if (repairedShell.Faces.Count(face => face.Surface is GeoObject.PlaneSurface) != context.sourceFaces.Count(face => face.Surface is GeoObject.PlaneSurface) || repairedShell.Faces.Count(face => face.Surface is GeoObject.CylindricalSurface) != context.sourceFaces.Count(face => face.Surface is GeoObject.CylindricalSurface) + 1 || repairedShell.Faces.Count(face => face.Surface is TriangularBoundarySurface) != context.sourceFaces.Count(face => face.Surface is TriangularBoundarySurface) + 1)
					return fail("candidate analytic surface counts mismatch");
				double tolerance = Math.Max(context.radius * 1.0e-4, componentTolerance);
				// The volume of the whole closed source shell is compared with that of the whole
				// closed rebuilt shell. The sign from materialSense makes the removed amount positive.
				double sourceVolume = toRound.Volume(tolerance);
				double resultVolume = repairedShell.Volume(tolerance);
				double removedVolume = materialSense * (sourceVolume - resultVolume);
				// baseTangentArea is the corner angle θ, and expectedRemoved is the height times
				// the cross-section between the two sides and the arc. For θ = 90° this is h·r²·(1
				// − π/4) ≈ 0.215·h·r².
				double baseTangentArea = Math.Acos(cosine);
				double expectedRemoved = height * context.radius * context.radius * (1.0 / Math.Tan(baseTangentArea / 2.0) - (Math.PI - baseTangentArea) / 2.0);
				// The upper bound adds 4·existingRadius·r² to allow for the changed corner patch;
				// less than half the expected amount is also rejected.
				double maximumRemoved = expectedRemoved + existingRadius * context.radius * context.radius * 4.0;
				if (!double.IsFinite(resultVolume) || removedVolume <= 0.0 || removedVolume < expectedRemoved * 0.5 || removedVolume > maximumRemoved)
					return fail("candidate volume is implausible source=" + sourceVolume.ToString("G17") + " result=" + resultVolume.ToString("G17") + " removed=" + removedVolume.ToString("G17"));
				// Strict validation uses the tighter component tolerance, not the looser volume
				// tolerance.
				if (!GeoObject.BRepDiagnostics.ValidateShellStrict(repairedShell, componentTolerance, out string strictReason))
					return fail("candidate strict validation failed: " + strictReason);
				context.writeTrace($"accepted faces={repairedShell.Faces.Length} edges={repairedShell.Edges.Length} volume={resultVolume:G17} existingR={existingRadius:G17} newR={context.radius:G17}");
				return repairedShell;
			} catch (Exception ex) {
				return fail("candidate exception " + ex.GetType().Name);
			}
		}
	}
}
