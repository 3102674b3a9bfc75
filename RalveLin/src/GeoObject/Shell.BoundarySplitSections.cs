/*
 * Prepares and repairs the section edge where two faces meet at a boundary split, so that its 3D
 * curve, its two face pcurves and its end vertices agree with boundary paves chosen on each face.
 * TrySelectBoundarySplitPaves picks a start and an end pave per face.
 * TryPrepareBoundarySplitSectionByPcurveTrim then runs clone, vertex preparation, pave check and
 * copy-back in that order. TryRebuildSectionFromBoundaryPcurves, TryRetargetSectionPcurve and
 * TryRetargetSectionCurve are other ways to fit curves to given endpoints. Closeness is judged by
 * a chain of tolerances: PcurveVertexSyncTolerance feeds PcurveSurfaceConsistencyTolerance, which
 * feeds BoundaryPaveFusionTolerance. Failures come back as false with a short reason text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Runtime.Serialization.Formatters;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
	public partial class Shell: IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
	{
		/// <summary>
		/// All work before the last step is done on a clone, so a failure in cloning, vertex
		/// preparation or the pave check leaves `section` as it was. Only CopyPreparedSection
		/// writes into `section`, which is why it runs last.
		/// </summary>
		private static bool TryPrepareBoundarySplitSectionByPcurveTrim(Edge section, Face face1, Face face2,
			IxviToBoundarySplitPaves firstPaves,
			IxviToBoundarySplitPaves secondPaves,
			double tolerance, out string reason)
		{
			reason = null;
			// The clone holds its own copies of the 3D curve and of both face pcurves. Null means
			// a curve or pcurve was missing, or cloning threw.
			Edge prepared = CloneSectionEdgeForFacePcurveTrim(section, face1, face2);
			if (prepared == null)
			{
				reason = "could not clone section with face pcurves";
				return false;
			}
			if (!TryPrepareHistoryBatchSectionVertices(prepared, face1, face2, firstPaves, secondPaves, tolerance, out reason))
			{
				return false;
			}
			if (!PreparedSectionMatchesBoundaryPaves(prepared, face1, face2, firstPaves, secondPaves, tolerance, out reason))
			{
				return false;
			}
			if (!CopyPreparedSection(section, prepared, face1, face2, firstPaves, secondPaves, out reason))
			{
				return false;
			}
			TraceThick("GetRawOffset history batch prepared section from existing face pcurves");
			return true;
		}

		/// <summary>
		/// In the clone, face1 is always primary and face2 always secondary, whatever their roles
		/// were on `section`. Each face keeps its Forward flag from the original. The end vertices
		/// are new, built from the cloned curve's endpoints. Any exception gives null instead of
		/// propagating.
		/// </summary>
		private static Edge CloneSectionEdgeForFacePcurveTrim(Edge section, Face face1, Face face2)
		{
			if(section?.Curve3D == null || face1 == null || face2 == null)
			{
				return null;
			}
			try
			{
				ICurve curve3D = section.Curve3D.Clone();
				RalveLin.Curve2D.ICurve2D pcurve1 = section.Curve2D(face1)?.Clone();
				RalveLin.Curve2D.ICurve2D pcurve2 = section.Curve2D(face2)?.Clone();
				if(curve3D == null || pcurve1 == null || pcurve2 == null)
				{
					return null;
				}
				// Each cloned pcurve is pointed at the cloned 3D curve rather than at the
				// section's curve. This only happens when both have the projected/dual-surface
				// types checked in RebindProjectedPcurveToCurve.
				RebindProjectedPcurveToCurve(pcurve1, curve3D);
				RebindProjectedPcurveToCurve(pcurve2, curve3D);
				Edge cloned = new Edge(null, curve3D);
				cloned.SetVertices(new Vertex(curve3D.StartPoint), new Vertex(curve3D.EndPoint));
				cloned.SetPrimary(face1, pcurve1, section.Forward(face1));
				cloned.SetSecondary(face2, pcurve2, section.Forward(face2));
				return cloned;
			}
			catch
			{
				return null;
			}
		}

		/// <summary>
		/// Does nothing unless the pcurve is an InterpolatedDualSurfaceCurve.ProjectedCurve and the
		/// 3D curve is an InterpolatedDualSurfaceCurve. In every other case the pcurve is left
		/// bound as it was.
		/// </summary>
		private static void RebindProjectedPcurveToCurve(RalveLin.Curve2D.ICurve2D pcurve, ICurve curve3D)
		{
			if(!(pcurve is InterpolatedDualSurfaceCurve.ProjectedCurve projected))
			{
				return;
			}
			if(!(curve3D is InterpolatedDualSurfaceCurve offsetCurve))
			{
				return;
			}
			projected.SetCurve3d(offsetCurve);
		}

		/// <summary>
		/// Four checks run in a fixed order: face1 start, face2 start, face1 end, face2 end. Curve
		/// start is matched against each StartPave and curve end against each EndPave. The first
		/// mismatch returns, with its face and end put in front of the reason. A null pave set
		/// fails as "missing boundary pave".
		/// </summary>
		private static bool PreparedSectionMatchesBoundaryPaves(Edge section, Face face1, Face face2,
			IxviToBoundarySplitPaves firstPaves,
			IxviToBoundarySplitPaves secondPaves,
			double tolerance, out string reason)
		{
			reason = null;
			if(section?.Curve3D == null)
			{
				reason = "missing prepared section";
				return false;
			}
			double fusion = BoundaryPaveFusionTolerance(tolerance);
			GeoPoint start = section.Curve3D.StartPoint;
			GeoPoint end = section.Curve3D.EndPoint;
			if(!BoundaryPaveMatchesPoint(face1, firstPaves?.StartPave, start, fusion, out reason))
			{
				reason = "face1 start " + reason;
				return false;
			}
			if(!BoundaryPaveMatchesPoint(face2, secondPaves?.StartPave, start, fusion, out reason))
			{
				reason = "face2 start " + reason;
				return false;
			}
			if(!BoundaryPaveMatchesPoint(face1, firstPaves?.EndPave, end, fusion, out reason))
			{
				reason = "face1 end " + reason;
				return false;
			}
			if(!BoundaryPaveMatchesPoint(face2, secondPaves?.EndPave, end, fusion, out reason))
			{
				reason = "face2 end " + reason;
				return false;
			}
			return true;
		}

		/// <summary>
		/// The pave's FacePoint is evaluated on the surface of the `face` argument, not on the
		/// pave's own Face. The 3D distance (the `|` operator) must then be at most `allowed`.
		/// Exceptions during evaluation become a reason instead of propagating.
		/// </summary>
		private static bool BoundaryPaveMatchesPoint(Face face, BRepSectionBoundaryPave pave, GeoPoint point, double allowed, out string reason)
		{
			reason = null;
			if(face?.Surface == null || pave == null)
			{
				reason = "missing boundary pave";
				return false;
			}
			try
			{
				GeoPoint paveWorld = face.Surface.PointAt(pave.FacePoint);
				double distance = paveWorld | point;
				if(distance > allowed)
				{
					reason = "boundary point distance=" + distance.ToString("R") + " allowed=" + allowed.ToString("R");
					return false;
				}
				return true;
			}
			catch(Exception ex)
			{
				reason = "boundary point exception=" + ex.GetType().Name + ": " + ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Replaces the target's 3D curve and builds fresh start and end vertices. Each vertex
		/// records the UV of both faces' paves. Each pcurve is then written into whichever slot,
		/// primary or secondary, holds that face on the target. If the target owns neither slot for
		/// a face, the method returns false after Curve3D and the vertices have already been
		/// replaced.
		/// </summary>
		private static bool CopyPreparedSection(Edge target, Edge prepared, Face face1, Face face2,
			IxviToBoundarySplitPaves firstPaves,
			IxviToBoundarySplitPaves secondPaves,
			out string reason)
		{
			reason = null;
			if(target == null || prepared?.Curve3D == null)
			{
				reason = "missing prepared edge";
				return false;
			}
			RalveLin.Curve2D.ICurve2D pcurve1 = prepared.Curve2D(face1);
			RalveLin.Curve2D.ICurve2D pcurve2 = prepared.Curve2D(face2);
			if(pcurve1 == null || pcurve2 == null)
			{
				reason = "prepared edge has no face pcurves";
				return false;
			}
			target.Curve3D = prepared.Curve3D;
			Vertex startVertex = new Vertex(prepared.Curve3D.StartPoint);
			Vertex endVertex = new Vertex(prepared.Curve3D.EndPoint);
			// Null paves are skipped, so a vertex may end up with fewer than two face positions.
			AddBoundaryPavePosition(startVertex, firstPaves?.StartPave);
			AddBoundaryPavePosition(startVertex, secondPaves?.StartPave);
			AddBoundaryPavePosition(endVertex, firstPaves?.EndPave);
			AddBoundaryPavePosition(endVertex, secondPaves?.EndPave);
			target.SetVertices(startVertex, endVertex);
			// Ownership is looked up on the target, because the prepared clone always holds face1
			// as primary, which need not match the target.
			if(target.PrimaryFace == face1)
			{
				target.SetPrimary(face1, pcurve1, prepared.Forward(face1));
			}
			else if(target.SecondaryFace == face1)
			{
				target.SetSecondary(face1, pcurve1, prepared.Forward(face1));
			}
			else
			{
				reason = "target edge does not own first face";
				return false;
			}
			if(target.PrimaryFace == face2)
			{
				target.SetPrimary(face2, pcurve2, prepared.Forward(face2));
			}
			else if(target.SecondaryFace == face2)
			{
				target.SetSecondary(face2, pcurve2, prepared.Forward(face2));
			}
			else
			{
				reason = "target edge does not own second face";
				return false;
			}
			return true;
		}

		/// <summary>
		/// Builds straight UV segments between each face's start and end pave and passes them as
		/// stored pcurves to BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves. The result is
		/// then oriented and checked against both faces and against startPoint/endPoint. `section`
		/// is only null-checked and is never modified. curve3D is assigned only on success. On some
		/// failure paths firstPcurve/secondPcurve can still hold the rebuilt pcurves.
		/// </summary>
		private static bool TryRebuildSectionFromBoundaryPcurves(Edge section, Face face1, Face face2,
			IxviToBoundarySplitPaves firstPaves,
			IxviToBoundarySplitPaves secondPaves,
			GeoPoint startPoint, GeoPoint endPoint, double tolerance,
			out ICurve curve3D,
			out RalveLin.Curve2D.ICurve2D firstPcurve,
			out RalveLin.Curve2D.ICurve2D secondPcurve,
			out string reason)
		{
			curve3D = null;
			firstPcurve = null;
			secondPcurve = null;
			reason = null;
			if(section == null || face1?.Surface == null || face2?.Surface == null ||
				firstPaves?.StartPave == null || firstPaves?.EndPave == null ||
				secondPaves?.StartPave == null || secondPaves?.EndPave == null)
			{
				reason = "missing pcurve rebuild inputs";
				return false;
			}
			GeoPoint2D firstStart = firstPaves.StartPave.FacePoint;
			GeoPoint2D firstEnd = firstPaves.EndPave.FacePoint;
			GeoPoint2D secondStart = secondPaves.StartPave.FacePoint;
			GeoPoint2D secondEnd = secondPaves.EndPave.FacePoint;
			// Minimum UV length between pave points on one face. It is ten times
			// VirtualBoundaryNodeTolerance, but never below 1e-7.
			double minUvLength = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-7);
			if((firstStart | firstEnd) <= minUvLength || (secondStart | secondEnd) <= minUvLength)
			{
				reason = "boundary pcurve endpoints are degenerate";
				return false;
			}
			// Example: tolerance 0.01 makes the threshold max(1e-4, Precision.eps). Boundary
			// points closer together than that are rejected as a zero-length section.
			if((startPoint | endPoint) <= Math.Max(tolerance * 0.01, Precision.eps))
			{
				reason = "boundary points are degenerate";
				return false;
			}
			try
			{
				RalveLin.Curve2D.ICurve2D imaginary1 = new RalveLin.Curve2D.Line2D(firstStart, firstEnd);
				RalveLin.Curve2D.ICurve2D imaginary2 = new RalveLin.Curve2D.Line2D(secondStart, secondEnd);
				ICurve rebuilt3d;
				RalveLin.Curve2D.ICurve2D rebuilt1;
				RalveLin.Curve2D.ICurve2D rebuilt2;
				string rebuildReason;
				// The builder's tolerance is at least the consistency tolerance, so a very small
				// caller tolerance cannot make it stricter than the later pcurve checks.
				if(!BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(face1, imaginary1, face2, imaginary2, Math.Max(tolerance, PcurveSurfaceConsistencyTolerance(tolerance)), out rebuilt3d, out rebuilt1, out rebuilt2, out rebuildReason))
				{
					reason = "boundary pcurve rebuild failed: " + rebuildReason;
					return false;
				}
				// A missing or near-zero-length 3D result is rejected using the same threshold as
				// the endpoint degeneracy test above.
				if(rebuilt3d == null || rebuilt3d.Length <= Math.Max(tolerance * 0.01, Precision.eps))
				{
					reason = "rebuilt boundary section is degenerate";
					return false;
				}
				firstPcurve = rebuilt1;
				secondPcurve = rebuilt2;
				if(firstPcurve == null || secondPcurve == null)
				{
					reason = "rebuilt boundary section has no pcurves";
					return false;
				}
				// Failures in AdjustPeriodic are ignored and the pcurve is kept as built. The
				// endpoint and consistency checks below decide whether it is usable.
				try
				{
					SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Area.GetExtent(), firstPcurve);
				}
				catch
				{
				}
				try
				{
					SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Area.GetExtent(), secondPcurve);
				}
				catch
				{
				}
				string reason1;
				// Each pcurve may be reversed so it runs from the start pave's UV to the end
				// pave's UV. The summed endpoint error allowed is max(minUvLength*10, 1e-6).
				if(!OrientPcurveToEndpoints(firstPcurve, firstStart, firstEnd, minUvLength, out reason1))
				{
					reason = "rebuilt face1 pcurve endpoints " + reason1;
					return false;
				}
				string reason2;
				if(!OrientPcurveToEndpoints(secondPcurve, secondStart, secondEnd, minUvLength, out reason2))
				{
					reason = "rebuilt face2 pcurve endpoints " + reason2;
					return false;
				}
				// The 3D curve follows the same start-to-end direction as the oriented pcurves.
				double direct3d = (rebuilt3d.StartPoint | startPoint) + (rebuilt3d.EndPoint | endPoint);
				double reversed3d = (rebuilt3d.StartPoint | endPoint) + (rebuilt3d.EndPoint | startPoint);
				if(reversed3d < direct3d)
				{
					rebuilt3d.Reverse();
				}
				double gap1;
				// Both pcurves must trace the 3D curve at the five sample parameters. The check
				// runs after the reversal so that the parameters line up.
				if(!IsPcurveConsistentWith3D(rebuilt3d, face1, firstPcurve, tolerance, out gap1))
				{
					reason = "rebuilt face1 pcurve/3d gap=" + gap1.ToString("R");
					return false;
				}
				double gap2;
				if(!IsPcurveConsistentWith3D(rebuilt3d, face2, secondPcurve, tolerance, out gap2))
				{
					reason = "rebuilt face2 pcurve/3d gap=" + gap2.ToString("R");
					return false;
				}
				// The final drift check is tighter than the fusion tolerance. Each end must lie
				// within PcurveSurfaceConsistencyTolerance of the requested point. Example:
				// tolerance 0.01 with Precision.eps*1000 below 1e-4 gives 0.002.
				if((rebuilt3d.StartPoint | startPoint) > PcurveSurfaceConsistencyTolerance(tolerance) ||
					(rebuilt3d.EndPoint | endPoint) > PcurveSurfaceConsistencyTolerance(tolerance))
				{
					reason = "rebuilt boundary section endpoint drift";
					return false;
				}
				curve3D = rebuilt3d;
				return true;
			}
			catch(Exception ex)
			{
				reason = "boundary pcurve rebuild exception=" + ex.GetType().Name + ": " + ex.Message;
				curve3D = null;
				firstPcurve = null;
				secondPcurve = null;
				return false;
			}
		}

		/// <summary>
		/// Compares the summed endpoint distances for the pcurve as it is and for it reversed, and
		/// reverses it in place when the swapped pairing is closer. It then accepts if the better
		/// sum is at most max(tolerance*10, 1e-6). Example: tolerance 1e-7 gives a limit of 1e-6. A
		/// pcurve may therefore be reversed even when the method then returns false.
		/// </summary>
		private static bool OrientPcurveToEndpoints(RalveLin.Curve2D.ICurve2D pcurve, GeoPoint2D startUv, GeoPoint2D endUv, double tolerance, out string reason)
		{
			reason = null;
			if(pcurve == null)
			{
				reason = "missing pcurve";
				return false;
			}
			try
			{
				double direct = (pcurve.StartPoint | startUv) + (pcurve.EndPoint | endUv);
				double reversed = (pcurve.StartPoint | endUv) + (pcurve.EndPoint | startUv);
				if(reversed < direct)
				{
					pcurve.Reverse();
					direct = reversed;
				}
				if(direct > Math.Max(tolerance * 10.0, 1e-6))
				{
					reason = "gap=" + direct.ToString("R") + " tolerance=" + tolerance.ToString("R");
					return false;
				}
				return true;
			}
			catch(Exception ex)
			{
				reason = "exception=" + ex.GetType().Name + ": " + ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Stores the face's existing pcurve back into its slot with the forward flag set to true.
		/// The pcurve itself is not reversed. Missing inputs, a missing pcurve, a face the edge
		/// does not own, or any exception leave the edge unchanged.
		/// </summary>
		private static void NormalizeSectionForwardOnFace(Edge section, Face face)
		{
			if(section == null || face == null)
			{
				return;
			}
			try
			{
				RalveLin.Curve2D.ICurve2D pcurve = section.Curve2D(face);
				if(pcurve == null)
				{
					return;
				}
				if(section.PrimaryFace == face)
				{
					section.SetPrimary(face, pcurve, true);
				}
				else if(section.SecondaryFace == face)
				{
					section.SetSecondary(face, pcurve, true);
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Three candidates are tried in order: the existing pcurve trimmed between the parameters
		/// of startUv and endUv, then a projection of the 3D curve onto the face, then a straight
		/// UV line. The chosen curve's ends are forced to startUv/endUv, and it must then pass the
		/// five-sample 3D consistency check. The edge is written, with forward=true, only after
		/// that check passes.
		/// </summary>
		private static bool TryRetargetSectionPcurve(Edge section, Face face,
			GeoPoint2D startUv, GeoPoint2D endUv, double tolerance, out string reason)
		{
			reason = null;
			if(section == null || face?.Surface == null)
			{
				reason = "missing section or face";
				return false;
			}
			if((startUv | endUv) <= Math.Max(tolerance * 0.01, Precision.eps))
			{
				reason = "pcurve endpoints are degenerate";
				return false;
			}
			RalveLin.Curve2D.ICurve2D existingPcurve;
			try
			{
				existingPcurve = section.Curve2D(face);
			}
			catch
			{
				existingPcurve = null;
			}
			if(existingPcurve == null)
			{
				reason = "section edge has no pcurve on face";
				return false;
			}
			RalveLin.Curve2D.ICurve2D pcurve = null;
			try
			{
				double parameter1 = Clamp01(existingPcurve.PositionOf(startUv));
				double parameter2 = Clamp01(existingPcurve.PositionOf(endUv));
				// Parameters equal within 1e-10 mean both UVs map to the same spot, so no trim is
				// tried and the projection fallback runs.
				if(Math.Abs(parameter1 - parameter2) > 1e-10)
				{
					pcurve = existingPcurve.Trim(Math.Min(parameter1, parameter2), Math.Max(parameter1, parameter2));
					if(pcurve != null)
					{
						double direct = (pcurve.StartPoint | startUv) + (pcurve.EndPoint | endUv);
						double reversed = (pcurve.StartPoint | endUv) + (pcurve.EndPoint | startUv);
						if(reversed < direct)
						{
							pcurve.Reverse();
							direct = reversed;
						}
						double minUvLength = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-7);
						// A trim whose summed endpoint distance in its better orientation exceeds
						// minUvLength is dropped in favour of projection.
						if(direct > minUvLength)
						{
							pcurve = null;
						}
					}
				}
			}
			catch
			{
				pcurve = null;
			}
			if(pcurve == null)
			{
				pcurve = ProjectSectionCurveOnFace(face, section.Curve3D, tolerance);
				if(pcurve != null)
				{
					// A requested UV that does not evaluate near the matching 3D end is replaced
					// by the projection's own endpoint. This keeps the forced endpoints below on
					// the 3D curve.
					if(!IsUvConsistentWithPoint(face, startUv, section.Curve3D.StartPoint, tolerance))
					{
						startUv = pcurve.StartPoint;
					}
					if(!IsUvConsistentWithPoint(face, endUv, section.Curve3D.EndPoint, tolerance))
					{
						endUv = pcurve.EndPoint;
					}
				}
			}
			if(pcurve == null)
			{
				// Last resort when both trimming and projection gave nothing.
				pcurve = new RalveLin.Curve2D.Line2D(startUv, endUv);
			}
			try
			{
				SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), pcurve);
			}
			catch
			{
			}
			// The ends are set exactly, so vertex UVs recorded elsewhere from the same
			// startUv/endUv coincide with the pcurve ends.
			pcurve.StartPoint = startUv;
			pcurve.EndPoint = endUv;
			double gap;
			// On failure, a fresh projection is tried. Each end keeps the requested UV if that UV
			// lies on the 3D end, and otherwise takes the projection's endpoint. The projection
			// replaces the pcurve only if it passes the check.
			if(!IsSectionPcurveConsistentWith3D(section, face, pcurve, tolerance, out gap))
			{
				RalveLin.Curve2D.ICurve2D projected = ProjectSectionCurveOnFace(face, section.Curve3D, tolerance);
				if(projected != null)
				{
					if(IsUvConsistentWithPoint(face, startUv, section.Curve3D.StartPoint, tolerance))
					{
						projected.StartPoint = startUv;
					}
					else
					{
						startUv = projected.StartPoint;
					}
					if(IsUvConsistentWithPoint(face, endUv, section.Curve3D.EndPoint, tolerance))
					{
						projected.EndPoint = endUv;
					}
					else
					{
						endUv = projected.EndPoint;
					}
					try
					{
						SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), projected);
					}
					catch
					{
					}
					double projectedGap;
					if(IsSectionPcurveConsistentWith3D(section, face, projected, tolerance, out projectedGap))
					{
						pcurve = projected;
						gap = projectedGap;
						TraceThick("section pcurve retargeted by same-parameter projection face=" + (face.Surface?.GetType().Name ?? "null"));
					}
				}
				// The current pcurve is checked again because the projection may have been
				// rejected. `gap` is refreshed for the reason text.
				if(!IsSectionPcurveConsistentWith3D(section, face, pcurve, tolerance, out gap))
				{
					reason = "pcurve/3d gap=" + gap.ToString("R") + " tolerance=" + tolerance.ToString("R");
					return false;
				}
			}
			if(section.PrimaryFace == face)
			{
				section.SetPrimary(face, pcurve, true);
				return true;
			}
			if(section.SecondaryFace == face)
			{
				section.SetSecondary(face, pcurve, true);
				return true;
			}
			reason = "section edge does not own face";
			return false;
		}

		/// <summary>
		/// Evaluates the UV on the face surface and requires the 3D point to be within
		/// PcurveSurfaceConsistencyTolerance. A missing surface or an exception gives false.
		/// </summary>
		private static bool IsUvConsistentWithPoint(Face face, GeoPoint2D uv, GeoPoint point, double tolerance)
		{
			if(face?.Surface == null)
			{
				return false;
			}
			try
			{
				return (face.Surface.PointAt(uv) | point) <= PcurveSurfaceConsistencyTolerance(tolerance);
			}
			catch
			{
				return false;
			}
		}

		private static bool IsSectionPcurveConsistentWith3D(Edge section, Face face, RalveLin.Curve2D.ICurve2D pcurve,
			double tolerance, out double maxGap)
		{
			return IsPcurveConsistentWith3D(section?.Curve3D, face, pcurve, tolerance, out maxGap);
		}

		/// <summary>
		/// Evaluates the pcurve and the 3D curve at the same parameters 0, 0.25, 0.5, 0.75 and 1. A
		/// pcurve that follows the right path with a different parameter speed can therefore fail.
		/// Each 3D sample must also lie on the surface, except for a SurfaceCurve on an
		/// OffsetSurface. maxGap is the largest gap seen before returning. It is positive infinity
		/// for missing inputs or an exception.
		/// </summary>
		private static bool IsPcurveConsistentWith3D(ICurve curve3D, Face face, RalveLin.Curve2D.ICurve2D pcurve,
			double tolerance, out double maxGap)
		{
			maxGap = double.PositiveInfinity;
			if(curve3D == null || face?.Surface == null || pcurve == null)
			{
				return false;
			}
			double allowed = PcurveSurfaceConsistencyTolerance(tolerance);
			maxGap = 0.0;
			double[] samples = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
			for(int i = 0; i < samples.Length; i++)
			{
				try
				{
					GeoPoint curvePoint = face.Surface.PointAt(pcurve.PointAt(samples[i]));
					GeoPoint offsetPoint = curve3D.PointAt(samples[i]);
					double gap = offsetPoint | curvePoint;
					if(gap > maxGap)
					{
						maxGap = gap;
					}
					if(gap > allowed)
					{
						TraceThick("pcurve/3d consistency failed curve=" + (curve3D?.GetType().Name ?? "null") +
							" face=" + (face?.Surface?.GetType().Name ?? "null") +
							" pcurve=" + (pcurve?.GetType().Name ?? "null") +
							" t=" + samples[i].ToString("R") + " curveGap=" + gap.ToString("R") +
							" allowed=" + allowed.ToString("R") + " onCurve=" + offsetPoint.ToString() +
							" onSurface=" + curvePoint.ToString());
						return false;
					}
					if(curve3D is SurfaceCurve &&
						face.Surface is OffsetSurface)
					{
						// For this curve/surface pairing, only the pcurve-versus-curve gap is
						// checked; the surface distance is not.
						continue;
					}
					double surfaceGap = face.Surface.GetDistance(offsetPoint);
					if(surfaceGap > maxGap)
					{
						maxGap = surfaceGap;
					}
					if(surfaceGap > allowed)
					{
						TraceThick("pcurve/3d surface distance failed curve=" + (curve3D?.GetType().Name ?? "null") +
							" face=" + (face?.Surface?.GetType().Name ?? "null") +
							" pcurve=" + (pcurve?.GetType().Name ?? "null") +
							" t=" + samples[i].ToString("R") + " surfaceGap=" + surfaceGap.ToString("R") +
							" allowed=" + allowed.ToString("R") + " onCurve=" + offsetPoint.ToString());
						return false;
					}
				}
				catch
				{
					maxGap = double.PositiveInfinity;
					return false;
				}
			}
			return true;
		}

		private static double PcurveVertexSyncTolerance(double tolerance)
		{
			// A zero or tiny tolerance falls back to Precision.eps*1000. The result is clamped
			// from above to 1e-4 and from below to Precision.eps*1000. Example: tolerance 0.01
			// gives 1e-4 when Precision.eps*1000 is smaller. A NaN input is not filtered here.
			double value = Math.Abs(tolerance);
			if(value <= Precision.eps)
			{
				value = Precision.eps * 1000.0;
			}
			// The face stores parameter-space pcurve endpoints and makes their
			// 3D evaluation agree within PcurveSurfaceConsistencyTolerance().
			// Keep the shared topological vertex in that representative domain;
			// intersection tolerances can be much larger than each face's
			// parameter-space consistency tolerance, and using them directly can
			// average a thick boundary rail into the shared edge endpoints.
			return Math.Max(Precision.eps * 1000.0, Math.Min(value, 0.0001));
		}

		private static double PcurveSurfaceConsistencyTolerance(double tolerance)
		{
			// Twenty times the sync tolerance, but at least 1e-5. Example: a sync tolerance of
			// 1e-4 gives 0.002, and 1e-6 gives 2e-5.
			return Math.Max(PcurveVertexSyncTolerance(tolerance) * 20.0, 1e-5);
		}

		private static double BoundaryPaveFusionTolerance(double tolerance)
		{
			// NaN, infinity and near-zero input are replaced first, so the tolerance chain never
			// receives them from here.
			double value = Math.Abs(tolerance);
			if(value <= Precision.eps || double.IsNaN(value) || double.IsInfinity(value))
			{
				value = Precision.eps * 1000.0;
			}
			double consistency = PcurveSurfaceConsistencyTolerance(value);
			// Twice the tolerance, capped at 25 times the consistency tolerance and never below
			// it. Example, with Precision.eps*1000 under 1e-6: tolerance 0.01 gives min(0.02,
			// 0.05) = 0.02. Tolerance 1 gives 0.05. Tolerance 1e-6 gives max(2e-5, 2e-6) = 2e-5.
			double bounded = Math.Min(value * 2.0, consistency * 25.0);
			return Math.Max(consistency, bounded);
		}

		/// <summary>
		/// Returns the midpoint of the two paves' 3D points when both evaluate, otherwise whichever
		/// one does, otherwise `fallback`. Unlike TryFuseBoundaryPavePoint, it does not check how
		/// far apart the two points are.
		/// </summary>
		private static GeoPoint AverageBoundaryPavePoint(BRepSectionBoundaryPave first, BRepSectionBoundaryPave second, GeoPoint fallback)
		{
			bool firstOk = TryBoundaryPavePoint(first, out GeoPoint p1);
			bool secondOk = TryBoundaryPavePoint(second, out GeoPoint p2);
			if(firstOk && secondOk)
			{
				return p1 + 0.5 * (p2 - p1);
			}
			if(firstOk)
			{
				return p1;
			}
			if(secondOk)
			{
				return p2;
			}
			return fallback;
		}

		/// <summary>
		/// Same choice as AverageBoundaryPavePoint, but two evaluable paves farther apart than
		/// PcurveSurfaceConsistencyTolerance are refused. A single evaluable pave is accepted
		/// without any check. On failure `point` is `fallback`.
		/// </summary>
		private static bool TryFuseBoundaryPavePoint(BRepSectionBoundaryPave first, BRepSectionBoundaryPave second, GeoPoint fallback, double tolerance, out GeoPoint point, out string reason)
		{
			reason = null;
			bool firstOk = TryBoundaryPavePoint(first, out GeoPoint p1);
			bool secondOk = TryBoundaryPavePoint(second, out GeoPoint p2);
			if(firstOk && secondOk)
			{
				double gap = p1 | p2;
				double allowed = PcurveSurfaceConsistencyTolerance(tolerance);
				if(gap > allowed)
				{
					point = fallback;
					reason = "paired boundary paves are not coincident distance=" + gap.ToString("R") + " allowed=" + allowed.ToString("R");
					return false;
				}
				point = p1 + 0.5 * (p2 - p1);
				return true;
			}
			if(firstOk)
			{
				point = p1;
				return true;
			}
			if(secondOk)
			{
				point = p2;
				return true;
			}
			point = fallback;
			reason = "no boundary pave point";
			return false;
		}

		/// <summary>
		/// Evaluates the pave on its own Face's surface. Returns false, with the point at
		/// GeoPoint.Origin, when the surface is missing or evaluation throws.
		/// </summary>
		private static bool TryBoundaryPavePoint(BRepSectionBoundaryPave pave, out GeoPoint point)
		{
			point = GeoPoint.Origin;
			if(pave?.Face?.Surface == null)
			{
				return false;
			}
			try
			{
				point = pave.Face.Surface.PointAt(pave.FacePoint);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Trims a clone of the current 3D curve between the parameters of the two points, orients
		/// it, and accepts it only if its summed endpoint distance is within
		/// BoundaryPaveFusionTolerance. Every failure leaves section.Curve3D untouched. The
		/// degeneracy threshold here is max(tolerance*0.1, Precision.eps), ten times looser than
		/// the one in TryRebuildSectionFromBoundaryPcurves.
		/// </summary>
		private static bool TryRetargetSectionCurve(Edge section, GeoPoint startPoint, GeoPoint endPoint, double tolerance, out string reason)
		{
			reason = null;
			if(section?.Curve3D == null)
			{
				reason = "section has no 3d curve";
				return false;
			}
			if((startPoint | endPoint) <= Math.Max(tolerance * 0.1, Precision.eps))
			{
				reason = "section endpoints are degenerate";
				return false;
			}
			try
			{
				ICurve oldCurve = section.Curve3D.Clone();
				double parameter1 = Clamp01(oldCurve.PositionOf(startPoint));
				double parameter2 = Clamp01(oldCurve.PositionOf(endPoint));
				if(Math.Abs(parameter1 - parameter2) > 1e-10)
				{
					oldCurve.Trim(Math.Min(parameter1, parameter2), Math.Max(parameter1, parameter2));
					double direct = (oldCurve.StartPoint | startPoint) + (oldCurve.EndPoint | endPoint);
					double reversed = (oldCurve.StartPoint | endPoint) + (oldCurve.EndPoint | startPoint);
					if(reversed < direct)
					{
						oldCurve.Reverse();
						direct = reversed;
					}
					if(direct <= BoundaryPaveFusionTolerance(tolerance))
					{
						section.Curve3D = oldCurve;
						return true;
					}
				}
				// Reports the untrimmed curve's summed endpoint distance in its better
				// orientation. This path is also reached when the two positions coincide and no
				// trim was tried.
				double gap = Math.Min(
					(section.Curve3D.StartPoint | startPoint) + (section.Curve3D.EndPoint | endPoint),
					(section.Curve3D.StartPoint | endPoint) + (section.Curve3D.EndPoint | startPoint));
				reason = "section endpoints do not align with boundary paves gap=" + gap.ToString("R") +
					" allowed=" + BoundaryPaveFusionTolerance(tolerance).ToString("R");
				return false;
			}
			catch(Exception ex)
			{
				reason = "section retarget exception=" + ex.GetType().Name + ": " + ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Records the pave's UV on the pave's own Face. Null inputs and exceptions are ignored.
		/// </summary>
		private static void AddBoundaryPavePosition(Vertex vertex, BRepSectionBoundaryPave pave)
		{
			if(vertex == null || pave?.Face == null)
			{
				return;
			}
			try
			{
				vertex.AddPositionOnFace(pave.Face, pave.FacePoint);
			}
			catch
			{
			}
		}

		/// <summary>
		/// The pcurve must already run from startUv to endUv within epsUv; a reversed pcurve fails.
		/// Each UV must also evaluate within PcurveSurfaceConsistencyTolerance of its vertex. Both
		/// positions are recorded only when all checks pass. Null arguments show up as the
		/// exception reason.
		/// </summary>
		private static bool TryAddSectionVertexUv(Edge section, Face face, Vertex startVertex, Vertex endVertex,
			GeoPoint2D startUv, GeoPoint2D endUv, double tolerance, out string reason)
		{
			reason = null;
			try
			{
				RalveLin.Curve2D.ICurve2D pcurve = section.Curve2D(face);
				if(pcurve == null)
				{
					reason = "section edge has no pcurve";
					return false;
				}
				double epsUv = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-7);
				if((pcurve.StartPoint | startUv) > epsUv || (pcurve.EndPoint | endUv) > epsUv)
				{
					reason = "section pcurve endpoint mismatch";
					return false;
				}
				double epsWorld = PcurveSurfaceConsistencyTolerance(tolerance);
				if((face.Surface.PointAt(startUv) | startVertex.Position) > epsWorld ||
					(face.Surface.PointAt(endUv) | endVertex.Position) > epsWorld)
				{
					reason = "section vertex is not on face pcurve endpoint";
					return false;
				}
				startVertex.AddPositionOnFace(face, startUv);
				endVertex.AddPositionOnFace(face, endUv);
				return true;
			}
			catch(Exception ex)
			{
				reason = "section vertex uv exception=" + ex.GetType().Name + ": " + ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Enabled only by the value "1" or by "true" in any letter case. An unset variable, any
		/// other value, or an error reading it gives false.
		/// </summary>
		private static bool AllowExperimentalBoundarySplit()
		{
			try
			{
				string value = Environment.GetEnvironmentVariable("IXVITO_ENABLE_EXPERIMENTAL_BOUNDARY_SPLIT");
				return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Picks a start pave and an end pave for one face. Only paves on this face with a boundary
		/// edge, inside `allowedBoundaryLoop` if one is given, are considered. Lower scores win,
		/// and ties keep the earlier pave. The two picks must differ, and each must lie within
		/// BoundaryPaveFusionTolerance of its 3D curve end.
		/// </summary>
		private static bool TrySelectBoundarySplitPaves(Face face, Edge section,
			IReadOnlyList<BRepSectionBoundaryPave> paves,
			IReadOnlyList<Edge> allowedBoundaryLoop,
			double tolerance, out IxviToBoundarySplitPaves selected, out string reason)
		{
			selected = null;
			reason = null;
			if(face == null || section == null || paves == null || paves.Count < 2)
			{
				reason = "not enough paves";
				return false;
			}
			RalveLin.Curve2D.ICurve2D sectionPcurve;
			try
			{
				sectionPcurve = section.Curve2D(face);
			}
			catch
			{
				sectionPcurve = null;
			}
			if(sectionPcurve == null)
			{
				reason = "section edge has no pcurve on face";
				return false;
			}
			BRepSectionBoundaryPave bestStart = null;
			BRepSectionBoundaryPave bestEnd = null;
			double bestStartScore = double.MaxValue;
			double bestEndScore = double.MaxValue;
			double bestStartDistance = double.MaxValue;
			double bestEndDistance = double.MaxValue;
			for(int i = 0; i < paves.Count; i++)
			{
				BRepSectionBoundaryPave pave = paves[i];
				if(pave == null || pave.Face != face || pave.BoundaryEdge == null)
				{
					continue;
				}
				// A null allowedBoundaryLoop means every boundary edge is allowed.
				if(allowedBoundaryLoop != null && !allowedBoundaryLoop.Contains(pave.BoundaryEdge))
				{
					continue;
				}
				double startUvDistance;
				double endUvDistance;
				double startWorldGap;
				double endWorldGap;
				try
				{
					startUvDistance = pave.FacePoint | sectionPcurve.StartPoint;
					endUvDistance = pave.FacePoint | sectionPcurve.EndPoint;
					GeoPoint surfacePoint = face.Surface.PointAt(pave.FacePoint);
					startWorldGap = surfacePoint | section.Curve3D.StartPoint;
					endWorldGap = surfacePoint | section.Curve3D.EndPoint;
				}
				catch
				{
					continue;
				}
				// The score adds the parameter term to a UV distance. Example: Clamp01 gives 0.02
				// and the start UV distance is 0.001, so the start score is 0.021. For a pave
				// whose Clamp01 is 0.97 and end distance is 0.002, the end score is 0.03 + 0.002 =
				// 0.032.
				double startScore = Math.Abs(Clamp01(pave.SectionParameter)) + startUvDistance;
				if(startScore < bestStartScore)
				{
					bestStartScore = startScore;
					// The world gap is stored only for the current winner. A winning pave that is
					// far away in 3D fails the whole selection below; the next-best pave is not
					// used instead.
					bestStartDistance = startWorldGap;
					bestStart = pave;
				}
				double endScore = Math.Abs(1.0 - Clamp01(pave.SectionParameter)) + endUvDistance;
				if(endScore < bestEndScore)
				{
					bestEndScore = endScore;
					bestEndDistance = endWorldGap;
					bestEnd = pave;
				}
			}
			// One pave winning both ends, for example when only one pave passes the filters, is
			// refused.
			if(bestStart == null || bestEnd == null || ReferenceEquals(bestStart, bestEnd))
			{
				reason = "could not select two distinct endpoint paves";
				return false;
			}
			double endpointTol = BoundaryPaveFusionTolerance(tolerance);
			if(bestStartDistance > endpointTol || bestEndDistance > endpointTol)
			{
				// The message shows the caller's raw tolerance, not the fusion tolerance actually
				// compared.
				reason = "pave endpoint gap too large start=" + bestStartDistance.ToString("R") +
					" end=" + bestEndDistance.ToString("R") + " tolerance=" + tolerance.ToString("R");
				return false;
			}
			selected = new IxviToBoundarySplitPaves
			{
				StartPave = bestStart,
				EndPave = bestEnd
			};
			return true;
		}
	}
}
