/*
 * Builds a closing section edge and a closed face loop for the planar rim of a shell, builds
 * planar rim faces, and traces diagnostics for that work. TryBuildReleasePlaneSectionWire swaps an
 * open edge of a face loop for a section edge. It may first replace that section with a straight
 * UV bridge from TryCreateReleasePlaneSectionFromLoopGap, then runs several wire-builder
 * strategies until one yields a loop that holds the section.
 * TrySnapSectionLoopJoinVerticesFromPCurves then makes a selected section share its neighbours'
 * vertices. Rim faces come either from an inward offset of the outer boundary on a plane or from
 * pairing outer and inner edges one to one. The remaining helpers only collect, order and report
 * edges and curves through TraceThick.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Attribute;
using System.Runtime.Serialization;
using RalveLin.Curve2D;
using RalveLin.Shapes;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
		/// <summary>
		/// Returns true with a loop on the face that is meant to hold the section and takes the
		/// place of the face loop that held oldOpenEdge. The candidate edges are that loop without
		/// the old edge, plus the section. The section may first be rebuilt across the loop gap.
		/// Builder strategies are then tried in a fixed order, and up to two fallback selections
		/// follow. On failure, reason says which stage stopped. isOutline and holeIndex come from
		/// the loop lookup.
		/// </summary>
		private static bool TryBuildReleasePlaneSectionWire(Face face, Edge oldOpenEdge, Edge section, Face supportReleaseFace, double tolerance, out bool isOutline, out int holeIndex, out BRepWire2DLoop selected, out string reason)
		{
			selected = null;
			reason = null;
			// Only the loop that holds the old edge supplies neighbours; if no loop of the face
			// holds it, nothing else is tried.
			if (!TryGetLoopContainingEdge(face, oldOpenEdge, out isOutline, out holeIndex, out Edge[] sourceLoop))
			{
				reason = "old open edge is not on a face loop";
				return false;
			}

			// Drops nulls, duplicates and the old edge. Example: loop [a, b, old, c] with section
			// s gives {a, b, c, s}; if s is already in the loop it is not added twice.
			List<Edge> candidateEdges = new List<Edge>();
			for (int i = 0; i < sourceLoop.Length; i++)
			{
				Edge edge = sourceLoop[i];
				if (edge != null && edge != oldOpenEdge && !candidateEdges.Contains(edge))
					candidateEdges.Add(edge);
			}
			if (!candidateEdges.Contains(section))
				candidateEdges.Add(section);
			// With fewer than two edges no closed loop can form, e.g. when the loop held only the
			// old edge and the section.
			if (candidateEdges.Count < 2)
			{
				reason = "candidate edge set is too small";
				return false;
			}

			// Kept as a one-element array because every selection and tracing helper takes a set
			// of section edges.
			Edge[] sectionEdges = new Edge[] { section };
			// If this fails, the original section is kept and only the reason is traced; the
			// failure does not end the build.
			if (TryCreateReleasePlaneSectionFromLoopGap(
					face,
					oldOpenEdge,
					section,
					supportReleaseFace,
					sourceLoop,
					tolerance,
					out Edge loopGapSection,
					out string loopGapReason))
			{
				// The replaced section is removed first, so the builder never sees both the old
				// and the rebuilt bridge across the same gap.
				candidateEdges.Remove(section);
				section = loopGapSection;
				sectionEdges = new Edge[] { section };
				if (!candidateEdges.Contains(section))
					candidateEdges.Add(section);
				TraceThick("MakeThick rim outer-plane release section rebuilt from face-local loop gap");
			}
			else
			{
				TraceThick("MakeThick rim outer-plane release section loop-gap rebuild skipped: " + loopGapReason);
			}

			// Candidates are reordered relative to the section before any builder sees them.
			candidateEdges = OrderHistoryBatchCandidateEdgesForSection(candidateEdges, sectionEdges);
			TraceThick("MakeThick rim outer-plane release section wire build start edges=" + candidateEdges.Count +
				" sectionEdges=" + (sectionEdges != null ? sectionEdges.Length : 0) +
				" face=" + (face.Surface?.GetType().Name ?? "null"));
			TraceThick("MakeThick rim outer-plane release section wire pruned start");
			// Four strategies run in order: pruned, pruned with local splits, plain, and local
			// splits. The first that succeeds stops the chain. Each attempt overwrites loops and
			// loopReport, so after a full failure they hold the last attempt's result.
			bool built = BRepWireBuilder2D.TryBuildFaceLoopsPruned(face, candidateEdges, tolerance, out List<BRepWire2DLoop> loops, out BRepFaceLoopValidationReport loopReport);
			TraceThick("MakeThick rim outer-plane release section wire pruned done result=" + built + " loops=" + (loops?.Count ?? 0) + " report=" + (loopReport == null ? "null" : loopReport.ToString()));
			if (!built)
			{
				TraceThick("MakeThick rim outer-plane release section wire local-split-pruned start");
				built = BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplitsPruned(face, candidateEdges, tolerance, out loops, out loopReport);
				TraceThick("MakeThick rim outer-plane release section wire local-split-pruned done result=" + built + " loops=" + (loops?.Count ?? 0) + " report=" + (loopReport == null ? "null" : loopReport.ToString()));
			}
			if (!built)
			{
				TraceThick("MakeThick rim outer-plane release section wire normal start");
				built = BRepWireBuilder2D.TryBuildFaceLoops(face, candidateEdges, tolerance, out loops, out loopReport);
				TraceThick("MakeThick rim outer-plane release section wire normal done result=" + built + " loops=" + (loops?.Count ?? 0) + " report=" + (loopReport == null ? "null" : loopReport.ToString()));
			}
			if (!built)
			{
				TraceThick("MakeThick rim outer-plane release section wire local-split start");
				built = BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplits(face, candidateEdges, tolerance, out loops, out loopReport);
				TraceThick("MakeThick rim outer-plane release section wire local-split done result=" + built + " loops=" + (loops?.Count ?? 0) + " report=" + (loopReport == null ? "null" : loopReport.ToString()));
			}
			if (!built)
			{
				reason = "wire builder rejected release section: " + loopReport.ToString();
				return false;
			}

			// The old edge is passed as the required set to the selection and tracing helpers,
			// even though it is no longer among the candidates.
			HashSet<Edge> requiredOuterRimEdges = new HashSet<Edge>
			{
				oldOpenEdge
			};
			// Detailed candidate and loop traces run only when enabled; the failure path below
			// traces them unconditionally.
			if (TraceHistoryBatchCandidatesEnabled())
			{
				TraceHistoryBatchCandidateEdges(
					face,
					candidateEdges,
					sectionEdges,
					sourceLoop,
					requiredOuterRimEdges,
					tolerance,
					"MakeThick rim outer-plane release section");
				TraceHistoryBatchLoops(
					face,
					loops,
					sectionEdges,
					tolerance,
					"MakeThick rim outer-plane release section");
			}
			selected = SelectWireLoopContainingAnySection(
				face,
				loops,
				sectionEdges,
				sourceLoop,
				requiredOuterRimEdges,
				tolerance);
			// A selection with fewer than two edges counts as none. The pruned local-split builder
			// is then rerun, and loops and loopReport are replaced only if it succeeds.
			if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
			{
				if (BRepWireBuilder2D.TryBuildFaceLoopsWithLocalSplitsPruned(face, candidateEdges, tolerance, out List<BRepWire2DLoop> splitLoops, out BRepFaceLoopValidationReport splitReport))
				{
					loops = splitLoops;
					loopReport = splitReport;
					selected = SelectWireLoopContainingAnySection(
						face,
						loops,
						sectionEdges,
						sourceLoop,
						requiredOuterRimEdges,
						tolerance);
					TraceThick("MakeThick rim outer-plane release section retried with face-local split loops=" + (loops?.Count ?? 0) +
						" face=" + (face.Surface?.GetType().Name ?? "null"));
					if (TraceHistoryBatchCandidatesEnabled())
					{
						TraceHistoryBatchLoops(
							face,
							loops,
							sectionEdges,
							tolerance,
							"MakeThick rim outer-plane release section split");
					}
				}
			}
			// Last fallback: chains the candidates in order around the section, passing the same
			// tolerance for both of its tolerance parameters.
			if (selected == null || selected.Edges == null || selected.Edges.Length < 2)
			{
				if (TryBuildOrderedHistoryBatchLoop(
						face,
						candidateEdges,
						sectionEdges,
						tolerance,
						tolerance,
						out BRepWire2DLoop orderedSelected))
				{
					selected = orderedSelected;
					TraceThick("MakeThick rim outer-plane release section selected ordered loop edges=" + selected.Edges.Length +
						" area=" + selected.AbsoluteArea.ToString("R") +
						" face=" + (face.Surface?.GetType().Name ?? "null"));
				}
			}
			// Only a null selection fails here; a selection with fewer than two edges that
			// survived both fallbacks is still returned as success.
			if (selected == null)
			{
				TraceHistoryBatchCandidateEdges(
					face,
					candidateEdges,
					sectionEdges,
					sourceLoop,
					requiredOuterRimEdges,
					tolerance,
					"MakeThick rim outer-plane release section failed");
				TraceHistoryBatchLoops(
					face,
					loops,
					sectionEdges,
					tolerance,
					"MakeThick rim outer-plane release section failed");
				reason = "wire builder produced no release loop containing the section loops=" +
					(loops?.Count ?? 0) + " report=" + loopReport.ToString();
				return false;
			}
			return true;
		}

		/// <summary>
		/// Bridges the UV gap left by the old edge with a straight 2D line on face, from the end of
		/// the edge before it to the start of the edge after it. The bridge is lifted to a curve on
		/// the face surface and projected onto a release face. It is accepted only if it lies on
		/// both surfaces. Returns false with a reason when the gap is already closed, or already
		/// spanned by currentSection.
		/// </summary>
		private static bool TryCreateReleasePlaneSectionFromLoopGap(Face face, Edge oldOpenEdge, Edge currentSection, Face supportReleaseFace, Edge[] sourceLoop, double tolerance, out Edge section, out string reason)
		{
			section = null;
			reason = null;
			// At least three edges make the previous and next neighbours distinct from each other
			// and from the old edge.
			if (face?.Surface == null || oldOpenEdge == null || sourceLoop == null || sourceLoop.Length < 3)
			{
				reason = "missing loop gap inputs";
				return false;
			}
			int oldIndex = Array.IndexOf(sourceLoop, oldOpenEdge);
			if (oldIndex < 0)
			{
				reason = "old edge is not in source loop";
				return false;
			}
			// Cyclic neighbours: with oldIndex 0 in a five-edge loop, previous is index 4 and next
			// is index 1.
			Edge previous = sourceLoop[(oldIndex + sourceLoop.Length - 1) % sourceLoop.Length];
			Edge next = sourceLoop[(oldIndex + 1) % sourceLoop.Length];
			if (previous == null || next == null)
			{
				reason = "missing loop neighbor";
				return false;
			}
			ICurve2D previousCurve = null;
			ICurve2D nextCurve = null;
			ICurve2D currentCurve = null;
			// Any exception while fetching a pcurve leaves it null, so it is handled like a
			// missing pcurve below.
			try
			{
				previousCurve = previous.Curve2D(face);
			}
			catch
			{
			}
			try
			{
				nextCurve = next.Curve2D(face);
			}
			catch
			{
			}
			try
			{
				currentCurve = currentSection?.Curve2D(face);
			}
			catch
			{
			}
			if (previousCurve == null || nextCurve == null)
			{
				reason = "missing neighbor pcurves";
				return false;
			}

			GeoPoint2D p0 = previousCurve.EndPoint;
			GeoPoint2D p1 = nextCurve.StartPoint;
			double gap = UvDistanceOnFace(face, p0, p1);
			// Node tolerance is twenty times the virtual boundary node tolerance, at least 1e-6;
			// gaps up to it count as closed.
			double nodeTolerance = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 20d, 1e-6);
			if (gap <= nodeTolerance)
			{
				reason = "loop gap already closed";
				return false;
			}
			// The current section already spans the gap if its endpoints, in either direction, lie
			// within twice the node tolerance in total and its UV chord is at least half the gap.
			// Example: gap 1.0, node tolerance 1e-4, endpoint sum 1.5e-4 ≤ 2e-4 and chord 0.9 ≥
			// 0.5, so no bridge is built.
			if (currentCurve != null)
			{
				double sameOrder = UvDistanceOnFace(face, p0, currentCurve.StartPoint) + UvDistanceOnFace(face, p1, currentCurve.EndPoint);
				double reverseOrder = UvDistanceOnFace(face, p0, currentCurve.EndPoint) + UvDistanceOnFace(face, p1, currentCurve.StartPoint);
				double curveLength = UvDistanceOnFace(face, currentCurve.StartPoint, currentCurve.EndPoint);
				if (Math.Min(sameOrder, reverseOrder) <= nodeTolerance * 2d && curveLength >= gap * 0.5)
				{
					reason = "current section already spans loop gap";
					return false;
				}
			}

			// Later checks override earlier ones: the section's secondary face beats its primary
			// face, which beats supportReleaseFace. A candidate that is face itself is never
			// chosen.
			Face releaseFace = null;
			if (supportReleaseFace != null && !ReferenceEquals(supportReleaseFace, face))
				releaseFace = supportReleaseFace;
			if (currentSection?.PrimaryFace != null && !ReferenceEquals(currentSection.PrimaryFace, face))
				releaseFace = currentSection.PrimaryFace;
			if (currentSection?.SecondaryFace != null && !ReferenceEquals(currentSection.SecondaryFace, face))
				releaseFace = currentSection.SecondaryFace;
			if (releaseFace?.Surface == null)
			{
				reason = "missing release face";
				return false;
			}

			try
			{
				// The line is straight in face UV, so in 3D it follows the surface; the
				// SurfaceCurve gets a clone so the line stays separate for the primary pcurve.
				Line2D innerCurve2d = new Line2D(p0, p1);
				ICurve sectionCurve = new SurfaceCurve(face.Surface, innerCurve2d.Clone());
				// Curves of length up to max(0.1 × tolerance, eps) are rejected as degenerate.
				if (sectionCurve == null || sectionCurve.Length <= Math.Max(tolerance * 0.1, Precision.eps))
				{
					reason = "face-local loop gap curve is degenerate";
					return false;
				}

				// Projection with parameter 0 gives the pcurve of the same 3D curve on the release
				// face.
				ICurve2D releasePCurve = releaseFace.Surface.GetProjectedCurve(sectionCurve, 0d);
				if (releasePCurve == null)
				{
					reason = "could not create release-face pcurve";
					return false;
				}
				// Both pcurves must reproduce the 3D curve within max(5 × tolerance, 1e-4); for
				// tolerance 1e-5 that is 1e-4.
				double innerSurfaceGap = MeasureFaceCurveGap(face, sectionCurve, innerCurve2d);
				double releaseSurfaceGap = MeasureFaceCurveGap(releaseFace, sectionCurve, releasePCurve);
				double modelTolerance = Math.Max(tolerance * 5d, 1e-4);
				if (innerSurfaceGap > modelTolerance || releaseSurfaceGap > modelTolerance)
				{
					reason = "loop gap section is not on both faces innerGap=" + innerSurfaceGap.ToString("R") +
						" releaseGap=" + releaseSurfaceGap.ToString("R") + " tolerance=" + modelTolerance.ToString("R");
					return false;
				}

				// Fresh vertices sit at the 3D ends. Each gets UV positions on both faces, and
				// failures to register a position are ignored.
				Vertex v0 = new Vertex(sectionCurve.StartPoint);
				Vertex v1 = new Vertex(sectionCurve.EndPoint);
				try
				{
					v0.AddPositionOnFace(face, p0);
				}
				catch
				{
				}
				try
				{
					v1.AddPositionOnFace(face, p1);
				}
				catch
				{
				}
				try
				{
					v0.AddPositionOnFace(releaseFace, releasePCurve.StartPoint);
				}
				catch
				{
				}
				try
				{
					v1.AddPositionOnFace(releaseFace, releasePCurve.EndPoint);
				}
				catch
				{
				}

				// The new edge has no owner. face is primary with the UV line, releaseFace is
				// secondary with the projected pcurve, and both are marked forward.
				section = new Edge(null, sectionCurve);
				section.SetVertices(v0, v1);
				section.SetPrimary(face, innerCurve2d, true);
				section.SetSecondary(releaseFace, releasePCurve, true);
				TraceThick("MakeThick rim outer-plane release section loop-gap candidate uvGap=" + gap.ToString("R") +
					" innerGap=" + innerSurfaceGap.ToString("R") + " releaseGap=" + releaseSurfaceGap.ToString("R"));
				return true;
			}
			catch (Exception e)
			{
				// Any exception from curve, vertex or edge construction becomes a failure reason
				// instead of escaping.
				reason = "loop gap section exception=" + e.GetType().Name + ": " + e.Message;
				return false;
			}
		}

		/// <summary>
		/// Returns the first loop edge that is the section itself or that the history-batch test
		/// matches to it, or null if none matches or an input is null.
		/// </summary>
		private static Edge FindReleaseSectionEdgeInLoop(Face face, Edge[] loop, Edge section, double tolerance)
		{
			if (loop == null || section == null)
				return null;
			Edge[] sections = new Edge[] { section };
			for (int i = 0; i < loop.Length; i++)
			{
				Edge edge = loop[i];
				if (edge == null)
					continue;
				if (ReferenceEquals(edge, section))
					return edge;
				if (IsHistoryBatchSectionEdge(face, edge, sections, tolerance))
					return edge;
			}
			return null;
		}

		/// <summary>
		/// Makes the section in a selected loop share the end vertex of its previous neighbour and
		/// the start vertex of its next neighbour. First checks that the pcurves meet in UV and
		/// that the section ends match those vertices in 3D. Then it recomputes the section's 3D
		/// curve from its face pcurve. Returns false, with a reason, before changing anything if a
		/// check fails.
		/// </summary>
		private static bool TrySnapSectionLoopJoinVerticesFromPCurves(Face face, Edge[] loop, Edge section, double tolerance, string context, out string reason)
		{
			reason = null;
			if (face?.Surface == null || loop == null || section == null)
			{
				reason = "missing release section snap inputs";
				return false;
			}
			// Lookup is by reference, so the exact edge object held in the loop must be passed.
			int sectionIndex = Array.IndexOf(loop, section);
			if (sectionIndex < 0)
			{
				reason = "section edge is not in selected loop";
				return false;
			}
			int previousIndex = (sectionIndex + loop.Length - 1) % loop.Length;
			int nextIndex = (sectionIndex + 1) % loop.Length;
			Edge previous = loop[previousIndex];
			Edge next = loop[nextIndex];
			if (previous == null || next == null)
			{
				reason = "release section has null neighbor edge";
				return false;
			}
			// Unlike the loop-gap builder, exceptions from Curve2D are not caught here and leave
			// the method.
			ICurve2D previousCurve = previous.Curve2D(face);
			ICurve2D sectionCurve = section.Curve2D(face);
			ICurve2D nextCurve = next.Curve2D(face);
			if (previousCurve == null || sectionCurve == null || nextCurve == null)
			{
				reason = "release section loop has missing pcurve";
				return false;
			}

			// UV closure uses ten times the virtual node tolerance, half the factor used when
			// deciding a loop gap is closed.
			double nodeTolerance = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10d, 1e-6);
			double previousGap = UvDistanceOnFace(face, previousCurve.EndPoint, sectionCurve.StartPoint);
			double nextGap = UvDistanceOnFace(face, sectionCurve.EndPoint, nextCurve.StartPoint);
			if (previousGap > nodeTolerance || nextGap > nodeTolerance)
			{
				reason = "release section pcurve endpoints do not close startUvGap=" + previousGap.ToString("R") +
					" endUvGap=" + nextGap.ToString("R") + " tolerance=" + nodeTolerance.ToString("R");
				return false;
			}

			Vertex previousVertex = previous.EndVertex(face);
			Vertex nextVertex = next.StartVertex(face);
			if (previousVertex == null || nextVertex == null)
			{
				reason = "release section neighbor vertex is missing";
				return false;
			}

			GeoPoint sectionStart = face.Surface.PointAt(sectionCurve.StartPoint);
			GeoPoint sectionEnd = face.Surface.PointAt(sectionCurve.EndPoint);
			// Model tolerance is max(20 × pcurve consistency tolerance, 10 × tolerance).
			double modelTolerance = Math.Max(PcurveSurfaceConsistencyTolerance(tolerance) * 20d, tolerance * 10d);
			double sectionStartGap = sectionStart | previousVertex.Position;
			double sectionEndGap = sectionEnd | nextVertex.Position;
			if (sectionStartGap > modelTolerance || sectionEndGap > modelTolerance)
			{
				reason = "release section pcurve endpoints do not match neighbor vertices startModelGap=" + sectionStartGap.ToString("R") +
					" endModelGap=" + sectionEndGap.ToString("R") + " tolerance=" + modelTolerance.ToString("R");
				return false;
			}

			// The neighbour vertices record the section's own UV ends, so their face positions
			// agree with the section pcurve after snapping.
			try
			{
				previousVertex.AddPositionOnFace(face, sectionCurve.StartPoint);
			}
			catch
			{
			}
			try
			{
				nextVertex.AddPositionOnFace(face, sectionCurve.EndPoint);
			}
			catch
			{
			}
			// Vertex order follows the section's direction on face: if it runs reversed there, its
			// start vertex is the next neighbour's vertex.
			if (section.Forward(face))
				section.SetVertices(previousVertex, nextVertex);
			else
				section.SetVertices(nextVertex, previousVertex);
			// A failed 3D rebuild is only traced; the vertices are already shared, so the method
			// still reports success.
			if (!TryRebuildEdge3DCurveFromFacePCurve(section, face, MaxPcurveVertexAdjustmentDistance(face, tolerance), out string rebuildReason))
			{
				TraceThick(context + " section 3d rebuild from pcurve skipped: " + rebuildReason);
			}
			return true;
		}

		/// <summary>
		/// Enabled only when the environment variable is "1" or "true" in any letter case; unset,
		/// any other value, or an exception while reading it gives false.
		/// </summary>
		private static bool UsePlanarOffsetRimFallback()
		{
			try
			{
				string value = Environment.GetEnvironmentVariable("IXVITO_THICK_PLANAR_OFFSET_RIM");
				return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Orders the outer open edges into one oriented loop and projects them onto the plane. The
		/// inward offset border becomes a hole, giving a single annulus face. If that face fails
		/// its checks, it falls back to difference faces between the two borders. Returns null for
		/// fewer than three edges, a wall thickness not above precision, an unorderable loop, or
		/// any exception.
		/// </summary>
		private static List<Face> TryMakePlanarRimFaceFromOuterOffset(Plane plane, Edge[] outerOpenEdges, double wallThickness, double precision)
		{
			if (outerOpenEdges == null || outerOpenEdges.Length < 3)
				return null;
			if (wallThickness <= Math.Max(precision, Precision.eps))
				return null;
			OrientedEdgeLoop outerLoop = OrderOpenEdgesForOrientedLoop(outerOpenEdges, precision);
			if (outerLoop == null)
				return null;

			try
			{
				PlaneSurface surface = new PlaneSurface(plane);
				ICurve2D[] outerCurves = new ICurve2D[outerLoop.Edges.Length];
				for (int i = 0; i < outerLoop.Edges.Length; i++)
				{
					// Each 3D edge is projected with parameter 0; edges used backwards in the loop
					// are reversed in 2D so consecutive curves chain end to start.
					ICurve2D c2d = surface.GetProjectedCurve(outerLoop.Edges[i].Curve3D, 0d);
					if (c2d == null)
						return null;
					if (!outerLoop.Forward[i])
						c2d.Reverse();
					outerCurves[i] = c2d;
				}

				// The outer border is normalized to one orientation and the inner to the other, as
				// a bounded shape with a hole requires.
				Border outer = NormalizeBorderOrientation(new Border(outerCurves, true, true), true);
				Border inner = SelectBestPlanarOffsetInnerBorder(outer, wallThickness, precision);
				if (inner == null)
					return null;
				inner = NormalizeBorderOrientation(inner, false);

				Face annulus = Face.MakeFace(surface, new SimpleShape(outer, new Border[] { inner }));
				// The annulus is kept only if its consistency check passes and its boundary is
				// manifold; otherwise the result of the difference-face builder, possibly null, is
				// returned.
				if (annulus != null && annulus.CheckConsistency() && !HasNonManifoldFaceBoundary(annulus))
					return new List<Face> { annulus };

				List<Face> rimFaces = MakePlanarRimDifferenceFaces(surface, outer, inner, precision);
				return rimFaces;
			}
			catch (Exception e)
			{
				TraceThick("MakeThick rim outer-plane offset-inner exception=" + e.GetType().Name + ": " + e.Message);
				return null;
			}
		}

		/// <summary>
		/// Both offset signs are tried because which one shrinks the border depends on its
		/// orientation. The closed candidate with the largest area strictly between tolerance and
		/// outerArea − tolerance wins. Example: a 10×10 outer square (area 100) with wall 1 gives
		/// about 64 for the inward offset and 144 for the outward one. 144 is rejected, so 64 is
		/// selected.
		/// </summary>
		private static Border SelectBestPlanarOffsetInnerBorder(Border outer, double wallThickness, double precision)
		{
			if (outer == null)
				return null;
			double outerArea = Math.Abs(outer.Area);
			Border selected = null;
			double selectedArea = 0d;
			// Area tolerance is max(100 × precision², eps); for precision 1e-3 that is 1e-4.
			double tolerance = Math.Max(precision * precision * 100d, Precision.eps);
			double[] rawOffsets = new double[] { -Math.Abs(wallThickness), Math.Abs(wallThickness) };
			foreach (double rawOffset in rawOffsets)
			{
				Border[] parallels = null;
				try
				{
					// A throwing offset is treated like no result for that sign; the other sign is
					// still tried.
					parallels = outer.GetParallel(rawOffset, true, 0.001, 0d);
				}
				catch
				{
					parallels = null;
				}
				if (parallels == null)
					continue;
				foreach (Border candidate in parallels)
				{
					if (candidate == null || !candidate.IsClosed)
						continue;
					double candidateArea = Math.Abs(candidate.Area);
					if (candidateArea <= tolerance)
						continue;
					if (candidateArea >= outerArea - tolerance)
						continue;
					if (candidateArea > selectedArea)
					{
						selected = candidate;
						selectedArea = candidateArea;
					}
				}
			}
			if (selected != null)
				TraceThick("MakeThick rim outer-plane offset-inner selected area=" + selectedArea.ToString("R") + " outerArea=" + outerArea.ToString("R"));
			return selected;
		}
		/// <summary>
		/// Finds the shell that owns the inner open edges and traces how many of its edges lie on
		/// the plane, the gaps of their best chaining, and each edge's coordinates. Exceptions are
		/// traced, not thrown.
		/// </summary>
		private static void TracePlanarRimShellPlaneEdges(string context, Edge[] innerOpenEdges, Plane plane, double precision)
		{
			try
			{
				Shell shell = GetOpenEdgesOwnerShell(innerOpenEdges);
				if (shell == null || shell.Faces == null)
				{
					TraceThick(context + " shell=null");
					return;
				}
				Edge[] edges = CollectShellEdgesOnPlane(shell, plane, precision);
				TraceThick(context + " count=" + edges.Length + " gaps=" + TraceOpenEdgeLoopGaps(edges));
				TraceOpenEdgeCoordinates(context, edges, plane);
			}
			catch (Exception e)
			{
				TraceThick(context + " exception=" + e.GetType().Name + ": " + e.Message);
			}
		}

		/// <summary>
		/// An edge counts as on the plane when its start, middle (parameter 0.5) and end all lie
		/// within max(20 × precision, 100 × eps) of it. Edges no longer than that tolerance are
		/// skipped. Edges shared by faces appear once, and an edge that throws is skipped.
		/// </summary>
		private static Edge[] CollectShellEdgesOnPlane(Shell shell, Plane plane, double precision)
		{
			if (shell == null || shell.Faces == null)
				return Array.Empty<Edge>();
			double tolerance = Math.Max(precision * 20d, Precision.eps * 100d);
			HashSet<Edge> seen = new HashSet<Edge>();
			List<Edge> result = new List<Edge>();
			for (int i = 0; i < shell.Faces.Length; i++)
			{
				Edge[] edges = shell.Faces[i]?.AllEdges;
				if (edges == null)
					continue;
				for (int j = 0; j < edges.Length; j++)
				{
					Edge edge = edges[j];
					if (edge?.Curve3D == null || seen.Contains(edge))
						continue;
					try
					{
						if (edge.Curve3D.Length <= tolerance)
							continue;
						GeoPoint start = edge.Curve3D.StartPoint;
						GeoPoint middle = edge.Curve3D.PointAt(0.5);
						GeoPoint end = edge.Curve3D.EndPoint;
						if (Math.Abs(plane.Distance(start)) > tolerance)
							continue;
						if (Math.Abs(plane.Distance(middle)) > tolerance)
							continue;
						if (Math.Abs(plane.Distance(end)) > tolerance)
							continue;
						seen.Add(edge);
						result.Add(edge);
					}
					catch
					{
					}
				}
			}
			return result.ToArray();
		}

		/// <summary>
		/// Intersects the owning shell with the plane and traces every intersection curve's type,
		/// length, three sample points and plane distances, then whether they chain into a closed
		/// loop.
		/// </summary>
		private static void TracePlanarRimPlaneIntersectionCandidates(string context, Edge[] innerOpenEdges, Plane plane, double precision)
		{
			try
			{
				Shell shell = GetOpenEdgesOwnerShell(innerOpenEdges);
				if (shell == null)
				{
					TraceThick(context + " shell=null");
					return;
				}
				ICurve[] candidates = shell.GetPlaneIntersection(new PlaneSurface(plane));
				TraceThick(context + " count=" + (candidates?.Length ?? 0));
				if (candidates == null)
					return;
				for (int i = 0; i < candidates.Length; i++)
				{
					ICurve candidate = candidates[i];
					if (candidate == null)
						continue;
					GeoPoint s = candidate.StartPoint;
					GeoPoint m = candidate.PointAt(0.5);
					GeoPoint e = candidate.EndPoint;
					TraceThick(context + "[" + i + "] curve=" + candidate.GetType().Name + " len=" + candidate.Length.ToString("R") +
						" start=" + s.x.ToString("R") + "," + s.y.ToString("R") + "," + s.z.ToString("R") +
						" mid=" + m.x.ToString("R") + "," + m.y.ToString("R") + "," + m.z.ToString("R") +
						" end=" + e.x.ToString("R") + "," + e.y.ToString("R") + "," + e.z.ToString("R") +
						" dist=" + plane.Distance(s).ToString("R") + "/" + plane.Distance(m).ToString("R") + "/" + plane.Distance(e).ToString("R"));
				}
				ICurve[] ordered = OrderCurveLoop(candidates, precision);
				TraceThick(context + " ordered=" + (ordered == null ? "null" : ordered.Length.ToString()) + " gaps=" + TraceCurveLoopGaps(candidates, precision));
			}
			catch (Exception e)
			{
				TraceThick(context + " exception=" + e.GetType().Name + ": " + e.Message);
			}
		}

		/// <summary>
		/// Uses the first edge whose primary face, or secondary face if primary is null, is owned
		/// by a Shell; edges without such a face are skipped.
		/// </summary>
		private static Shell GetOpenEdgesOwnerShell(Edge[] edges)
		{
			if (edges == null)
				return null;
			for (int i = 0; i < edges.Length; i++)
			{
				Edge edge = edges[i];
				if (edge == null)
					continue;
				Face owner = edge.PrimaryFace;
				if (owner == null)
					owner = edge.SecondaryFace;
				if (owner?.Owner is Shell shell)
					return shell;
			}
			return null;
		}

		/// <summary>
		/// Chains the curves into one closed loop of clones, leaving the inputs untouched. Each
		/// start curve is tried in both directions, and each step greedily takes the unused curve
		/// with the nearest endpoint, reversing it when its end is nearer. Every step and the
		/// closing joint must stay within max(20 × precision, 100 × eps). Any null entry makes
		/// every attempt run out of curves, so the result is null.
		/// </summary>
		private static ICurve[] OrderCurveLoop(ICurve[] curves, double precision)
		{
			if (curves == null || curves.Length == 0)
				return null;
			double tolerance = Math.Max(precision * 20d, Precision.eps * 100d);
			for (int start = 0; start < curves.Length; start++)
			{
				for (int reverseStart = 0; reverseStart < 2; reverseStart++)
				{
					ICurve first = curves[start]?.Clone();
					if (first == null)
						continue;
					if (reverseStart != 0)
						first.Reverse();
					ICurve[] ordered = new ICurve[curves.Length];
					bool[] used = new bool[curves.Length];
					ordered[0] = first;
					used[start] = true;
					GeoPoint loopStart = first.StartPoint;
					GeoPoint current = first.EndPoint;
					bool failed = false;
					// Example: A runs P0→P1, B runs P2→P1, C runs P2→P0. Starting with A forward,
					// B is taken reversed (its end meets P1), then C forward, ending at P0, which
					// closes the loop.
					for (int step = 1; step < curves.Length; step++)
					{
						int nextIndex = -1;
						bool nextReversed = false;
						double best = double.MaxValue;
						for (int i = 0; i < curves.Length; i++)
						{
							if (used[i] || curves[i] == null)
								continue;
							double toStart = current | curves[i].StartPoint;
							if (toStart < best)
							{
								best = toStart;
								nextIndex = i;
								nextReversed = false;
							}
							double toEnd = current | curves[i].EndPoint;
							if (toEnd < best)
							{
								best = toEnd;
								nextIndex = i;
								nextReversed = true;
							}
						}
						if (nextIndex < 0 || best > tolerance)
						{
							failed = true;
							break;
						}
						ICurve next = curves[nextIndex].Clone();
						if (nextReversed)
							next.Reverse();
						ordered[step] = next;
						used[nextIndex] = true;
						current = next.EndPoint;
					}
					if (!failed && (current | loopStart) <= tolerance)
						return ordered;
				}
			}
			return null;
		}

		/// <summary>
		/// Reports the largest joint gap of the ordered loop, including the closing joint, and the
		/// closing gap from the last curve back to the first.
		/// </summary>
		private static string TraceCurveLoopGaps(ICurve[] curves, double precision)
		{
			try
			{
				ICurve[] ordered = OrderCurveLoop(curves, precision);
				if (ordered == null)
					return "unordered";
				double max = 0;
				double close = 0;
				for (int i = 0; i < ordered.Length; i++)
				{
					ICurve current = ordered[i];
					ICurve next = ordered[(i + 1) % ordered.Length];
					double gap = current.EndPoint | next.StartPoint;
					if (i == ordered.Length - 1)
						close = gap;
					if (gap > max)
						max = gap;
				}
				return "ordered max=" + max.ToString("R") + " close=" + close.ToString("R");
			}
			catch (Exception e)
			{
				return "exception=" + e.GetType().Name + ": " + e.Message;
			}
		}

		/// <summary>
		/// Traces, for each edge, its curve type, primary surface type, length, start, middle and
		/// end coordinates, and their plane distances; a failing edge gets its own exception line.
		/// </summary>
		private static void TraceOpenEdgeCoordinates(string context, Edge[] edges, Plane plane)
		{
			if (edges == null)
				return;
			for (int i = 0; i < edges.Length; i++)
			{
				Edge edge = edges[i];
				if (edge?.Curve3D == null)
				{
					TraceThick(context + "[" + i + "] null");
					continue;
				}
				try
				{
					GeoPoint s = edge.Curve3D.StartPoint;
					GeoPoint m = edge.Curve3D.PointAt(0.5);
					GeoPoint e = edge.Curve3D.EndPoint;
					TraceThick(context + "[" + i + "] curve=" + (edge.Curve3D?.GetType().Name ?? "null") +
						" face=" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
						" len=" + edge.Curve3D.Length.ToString("R") +
						" start=" + s.x.ToString("R") + "," + s.y.ToString("R") + "," + s.z.ToString("R") +
						" mid=" + m.x.ToString("R") + "," + m.y.ToString("R") + "," + m.z.ToString("R") +
						" end=" + e.x.ToString("R") + "," + e.y.ToString("R") + "," + e.z.ToString("R") +
						" dist=" + plane.Distance(s).ToString("R") + "/" + plane.Distance(m).ToString("R") + "/" + plane.Distance(e).ToString("R"));
				}
				catch (Exception e)
				{
					TraceThick(context + "[" + i + "] exception=" + e.GetType().Name + ": " + e.Message);
				}
			}
		}

		/// <summary>
		/// Reports joint gaps of the edges chained as an oriented loop, using a tolerance of
		/// max(eps, average length × 1e-6), e.g. 5e-5 for an average length of 50. If no oriented
		/// loop forms, it chains greedily from edge 0 without any tolerance and reports the largest
		/// jump, the distance back to edge 0's start and the number of joints used.
		/// </summary>
		private static string TraceOpenEdgeLoopGaps(Edge[] edges)
		{
			if (edges == null || edges.Length == 0)
				return "empty";
			try
			{
				OrientedEdgeLoop ordered = OrderOpenEdgesForOrientedLoop(edges, Math.Max(Precision.eps, AverageOpenEdgeLength(edges) * 1e-6));
				if (ordered != null && ordered.Edges != null && ordered.Forward != null)
				{
					double max = 0;
					double close = 0;
					for (int i = 0; i < ordered.Edges.Length; i++)
					{
						Edge first = ordered.Edges[i];
						Edge second = ordered.Edges[(i + 1) % ordered.Edges.Length];
						bool firstForward = ordered.Forward[i];
						bool secondForward = ordered.Forward[(i + 1) % ordered.Forward.Length];
						// Direction flags pick which end of each edge meets the next, so reversed
						// edges are measured from their start point.
						GeoPoint firstEnd = firstForward ? first.Curve3D.EndPoint : first.Curve3D.StartPoint;
						GeoPoint secondStart = secondForward ? second.Curve3D.StartPoint : second.Curve3D.EndPoint;
						double gap = firstEnd | secondStart;
						if (i == ordered.Edges.Length - 1)
							close = gap;
						if (gap > max)
							max = gap;
					}
					return "ordered max=" + max.ToString("R") + " close=" + close.ToString("R");
				}
				double greedyMax = 0;
				int usedGaps = 0;
				bool[] used = new bool[edges.Length];
				int start = 0;
				bool startForward = true;
				used[start] = true;
				GeoPoint current = edges[start].Curve3D.EndPoint;
				for (int k = 1; k < edges.Length; k++)
				{
					int nextIndex = -1;
					bool nextForward = true;
					double best = double.MaxValue;
					for (int i = 0; i < edges.Length; i++)
					{
						if (used[i] || edges[i]?.Curve3D == null)
							continue;
						double gapStart = current | edges[i].Curve3D.StartPoint;
						if (gapStart < best)
						{
							best = gapStart;
							nextIndex = i;
							nextForward = true;
						}
						double gapEnd = current | edges[i].Curve3D.EndPoint;
						if (gapEnd < best)
						{
							best = gapEnd;
							nextIndex = i;
							nextForward = false;
						}
					}
					if (nextIndex < 0)
						break;
					if (best > greedyMax)
						greedyMax = best;
					usedGaps++;
					used[nextIndex] = true;
					start = nextIndex;
					startForward = nextForward;
					current = startForward ? edges[start].Curve3D.EndPoint : edges[start].Curve3D.StartPoint;
				}
				GeoPoint firstPoint = edges[0].Curve3D.StartPoint;
				double close2 = current | firstPoint;
				return "unordered greedyMax=" + greedyMax.ToString("R") + " close=" + close2.ToString("R") + " usedGaps=" + usedGaps;
			}
			catch (Exception e)
			{
				return "exception=" + e.GetType().Name + ": " + e.Message;
			}
		}

		/// <summary>
		/// Returns 1 when no edge has a 3D curve, so tolerances derived from it stay positive.
		/// </summary>
		private static double AverageOpenEdgeLength(Edge[] edges)
		{
			double total = 0d;
			int count = 0;
			if (edges != null)
			{
				for (int i = 0; i < edges.Length; i++)
				{
					try
					{
						if (edges[i]?.Curve3D == null)
							continue;
						total += Math.Max(edges[i].Curve3D.Length, 0d);
						count++;
					}
					catch
					{
					}
				}
			}
			return count == 0 ? 1d : total / count;
		}
		/// <summary>
		/// Builds one planar rim face per outer edge, each between the outer edge and its own inner
		/// edge. Outer edges claim their best unused inner edge in array order, so an earlier outer
		/// edge can take an inner edge a later one fits better. Any unmatched edge or failed face
		/// returns null, while unused inner edges do not cause failure.
		/// </summary>
		private static List<Face> TryMakeMatchedPlanarRimFaces(Plane plane, Edge[] outerEdges, Edge[] innerEdges, double precision)
		{
			if (outerEdges == null || innerEdges == null)
				return null;
			if (outerEdges.Length == 0 || innerEdges.Length == 0)
				return null;

			bool[] innerUsed = new bool[innerEdges.Length];
			List<Face> rimFaces = new List<Face>();
			for (int outerIndex = 0; outerIndex < outerEdges.Length; outerIndex++)
			{
				Edge outerEdge = outerEdges[outerIndex];
				int matchIndex = FindMatchingPlanarRimInnerEdge(outerEdge, innerEdges, innerUsed, precision);
				if (matchIndex < 0)
					return null;

				Face face = MakePlanarRimFaceBetweenEdges(plane, outerEdge, innerEdges[matchIndex], precision);
				if (face == null)
					return null;

				rimFaces.Add(face);
				innerUsed[matchIndex] = true;
			}
			if (rimFaces.Count != outerEdges.Length)
				return null;
			return rimFaces;
		}

		/// <summary>
		/// Score is the sample distance plus a quarter of the length difference. The best score
		/// must not exceed max(1000 × precision, 0.35 × outer length). Example: outer length 10,
		/// inner 8 and sample distance 1 give 1 + 0.5 = 1.5 ≤ 3.5, so the edge is accepted.
		/// </summary>
		private static int FindMatchingPlanarRimInnerEdge(Edge outer, Edge[] innerEdges, bool[] usedInner, double precision)
		{
			if (outer?.Curve3D == null)
				return -1;
			double outerLength = Math.Max(outer.Curve3D.Length, precision);
			int best = -1;
			double bestScore = double.MaxValue;
			for (int i = 0; i < innerEdges.Length; i++)
			{
				if (usedInner[i] || innerEdges[i]?.Curve3D == null)
					continue;
				double innerLength = Math.Max(innerEdges[i].Curve3D.Length, precision);
				double curveGap = SymmetricSampleDistance(outer.Curve3D, innerEdges[i].Curve3D);
				double lengthPenalty = Math.Abs(outerLength - innerLength) * 0.25d;
				double score = curveGap + lengthPenalty;
				if (score < bestScore)
				{
					bestScore = score;
					best = i;
				}
			}
			if (best < 0)
				return -1;

			double tolerance = Math.Max(precision * 1000d, outerLength * 0.35d);
			if (bestScore > tolerance)
				return -1;

			return best;
		}

		/// <summary>
		/// Averages ten values: DistanceToCurveSamples for each curve's points at parameters 0,
		/// 0.25, 0.5, 0.75 and 1 against the other curve, so neither curve alone sets the result.
		/// </summary>
		private static double SymmetricSampleDistance(ICurve first, ICurve second)
		{
			double[] parameters = new double[] { 0d, 0.25d, 0.5d, 0.75d, 1d };
			double total = 0d;
			int count = 0;
			for (int i = 0; i < parameters.Length; i++)
			{
				total += DistanceToCurveSamples(first.PointAt(parameters[i]), second, parameters);
				total += DistanceToCurveSamples(second.PointAt(parameters[i]), first, parameters);
				count += 2;
			}
			return count == 0 ? double.MaxValue : total / count;
		}
    }
}
