	/*
	 * Prepares a section edge, the intersection of two faces, for the history batch. It pairs
	 * boundary paves of the two faces to fix where the edge starts and ends, trims the 3D curve
	 * and both face pcurves to that span, and then attaches vertices and pcurves to the Edge.
	 * TrySelectPairedBoundarySplitPaves and TrySelectBoundaryPavePairSpan pick the paves, and the
	 * resulting IxviToBoundarySplitPaves feed TryPrepareHistoryBatchSectionVertices, which trims,
	 * rebuilds or checks the curves and writes the edge. A pcurve comes from trimming the stored
	 * one where possible, otherwise from projecting the trimmed 3D curve, with endpoints snapped
	 * by a Gauss-Newton refinement. Section parameters are treated as normalized to [0,1], and
	 * most helpers report failure through false, null, NaN or a reason string instead of throwing.
	 */
	using RalveLin.Attribute;
	using RalveLin.Curve2D;
	using MathNet.Numerics.LinearAlgebra;
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Runtime.Serialization;
	using Vector = MathNet.Numerics.LinearAlgebra.Vector<double>;
	using static RalveLin.Attribute.ErrorLogger;
	using System.Text.Json.Serialization;

	namespace RalveLin.GeoObject
	{
		#region Shell
		public partial class Shell : IGeoObjectImpl, System.Runtime.Serialization.ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, System.Runtime.Serialization.IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
		{
			//History batch section boundary paves
			private static bool TryPrepareHistoryBatchSectionVertices(Edge section, Face face1, Face face2,
				IxviToBoundarySplitPaves firstPaves, IxviToBoundarySplitPaves secondPaves, double tolerance, out string reason)
			{
				// reason stays null on success; every false return sets it to a message the caller
				// can trace.
				reason = null;
				if (section?.Curve3D == null || face1?.Surface == null || face2?.Surface == null || firstPaves == null || secondPaves == null)
				{
					reason = "missing batch section inputs";
					return false;
				}

				// Each end parameter is the mean of the two faces' pave parameters. For example,
				// start paves at 0.10 and 0.12 give 0.11, and end paves at 0.90 and 0.88 give
				// 0.89. If both paves of an end are missing or out of range the result is NaN,
				// which the next check rejects.
				double startParameter = AverageSectionParameter(firstPaves.StartPave, secondPaves.StartPave);
				double endParameter = AverageSectionParameter(firstPaves.EndPave, secondPaves.EndPave);
				if (!IsValidUnitParameter(startParameter) || !IsValidUnitParameter(endParameter))
				{
					reason = "invalid section pave parameters";
					return false;
				}
				// A span of 1e-7 or less in normalized parameter would give a zero-length edge, so
				// it is refused before any trimming.
				if (Math.Abs(startParameter - endParameter) <= 1.0e-07)
				{
					reason = "section endpoints are degenerate";
					return false;
				}

				ICurve trimmed;
				ICurve2D firstPcurve;
				ICurve2D secondPcurve;
				// The dual-surface trim cuts the 3D curve and both pcurves together. The fallback
				// below trims only the 3D curve and derives each pcurve separately.
				if (!TryTrimDualSectionWithPCurves(section, face1, face2, startParameter, endParameter, out trimmed, out firstPcurve, out secondPcurve))
				{
					try
					{
						// Trimming runs on a clone over an ascending range, so the edge's own
						// curve is untouched until the assignment below. With start 0.89 and end
						// 0.11 the clone is trimmed to [0.11, 0.89] and then reversed, so it runs
						// from the start pave to the end pave.
						trimmed = section.Curve3D.Clone();
						double trimStart = Math.Min(startParameter, endParameter);
						double trimEnd = Math.Max(startParameter, endParameter);
						trimmed.Trim(trimStart, trimEnd);
						if (startParameter > endParameter)
							trimmed.Reverse();
					}
					catch (Exception trimEx)
					{
						reason = "section trim exception=" + trimEx.GetType().Name + ": " + trimEx.Message;
						return false;
					}

					// Trimming the stored pcurve is tried first. Projecting the trimmed 3D curve
					// is used when the stored pcurve is missing, degenerate or inconsistent.
					firstPcurve = TryTrimSectionPcurveOnFace(section, face1, startParameter, endParameter, trimmed, tolerance) ??
						ProjectSectionCurveOnFace(face1, trimmed, tolerance);
					secondPcurve = TryTrimSectionPcurveOnFace(section, face2, startParameter, endParameter, trimmed, tolerance) ??
						ProjectSectionCurveOnFace(face2, trimmed, tolerance);
				}

				// The length threshold is 1% of tolerance but never below Precision.eps; the
				// helpers use the same threshold for coincident pcurve endpoints.
				if (trimmed == null || trimmed.Length <= Math.Max(tolerance * 0.01, Precision.eps))
				{
					reason = "trimmed section is degenerate";
					return false;
				}
				if (firstPcurve == null || secondPcurve == null)
				{
					reason = "could not project section pcurves";
					return false;
				}
				// The gap is measured before any rebuild, so the trace and the failure message
				// report the gap of the trimmed curves themselves.
				double endpointGapBefore = MaxSectionPcurveEndpointGapToCurve(trimmed, face1, firstPcurve, face2, secondPcurve);
				// A successful canonical rebuild replaces all three curves. If the rebuild fails,
				// the trimmed curves are kept only when their endpoints already match the pcurve
				// endpoints within PcurveVertexSyncTolerance.
				if (TryRebuildHistoryBatchSectionFromPCurves(face1, face2, firstPcurve, secondPcurve, tolerance,
					out ICurve rebuiltTrimmed, out ICurve2D rebuiltFirstPcurve, out ICurve2D rebuiltSecondPcurve, out string rebuildReason))
				{
					trimmed = rebuiltTrimmed;
					firstPcurve = rebuiltFirstPcurve;
					secondPcurve = rebuiltSecondPcurve;
					TraceThick("GetRawOffset history batch rebuilt trimmed section from face pcurves endpointGapBefore=" +
						endpointGapBefore.ToString("R"));
				}
				else if (endpointGapBefore > PcurveVertexSyncTolerance(tolerance))
				{
					reason = "trimmed section endpoint/pcurve gap=" + endpointGapBefore.ToString("R") +
						" rebuild failed: " + rebuildReason;
					return false;
				}

				// Curve3D must be assigned before the consistency checks because they read the
				// curve from section. After this line, a false return leaves the new curve on the
				// edge, and from the vertex step on, the new vertices too.
				section.Curve3D = trimmed;
				if (!IsSectionPcurveConsistentWith3D(section, face1, firstPcurve, tolerance, out double firstGap3D))
				{
					reason = "face1 pcurve/3d gap=" + firstGap3D.ToString("R") + " tolerance=" + tolerance.ToString("R");
					return false;
				}
				if (!IsSectionPcurveConsistentWith3D(section, face2, secondPcurve, tolerance, out double secondGap3D))
				{
					reason = "face2 pcurve/3d gap=" + secondGap3D.ToString("R") + " tolerance=" + tolerance.ToString("R");
					return false;
				}

				{
					// The vertices are built from the final 3D endpoints, and their uv positions
					// are taken from the pcurve endpoints, so each vertex agrees with both faces'
					// pcurves.
					var startVertex = new Vertex(trimmed.StartPoint);
					var endVertex = new Vertex(trimmed.EndPoint);
					// Each position is added in its own try, so a failure for one face or one end
					// does not stop the others; a vertex may therefore lack a position on some
					// face.
					try
					{
						startVertex.AddPositionOnFace(face1, firstPcurve.StartPoint);
					}
					catch { }
					try
					{
						startVertex.AddPositionOnFace(face2, secondPcurve.StartPoint);
					}
					catch { }
					try
					{
						endVertex.AddPositionOnFace(face1, firstPcurve.EndPoint);
					}
					catch { }
					try
					{
						endVertex.AddPositionOnFace(face2, secondPcurve.EndPoint);
					}
					catch { }
					section.SetVertices(startVertex, endVertex);
				}

				// Each pcurve goes into whichever slot, primary or secondary, holds its face by
				// reference identity. face1 and face2 are checked separately, so each must already
				// be one of the edge's two faces.
				if (ReferenceEquals(section.PrimaryFace, face1))
					section.SetPrimary(face1, firstPcurve, true);
				else if (ReferenceEquals(section.SecondaryFace, face1))
					section.SetSecondary(face1, firstPcurve, true);
				else
				{
					reason = "section edge does not own first face";
					return false;
				}

				if (ReferenceEquals(section.PrimaryFace, face2))
					section.SetPrimary(face2, secondPcurve, true);
				else if (ReferenceEquals(section.SecondaryFace, face2))
					section.SetSecondary(face2, secondPcurve, true);
				else
				{
					reason = "section edge does not own second face";
					return false;
				}

				return true;
			}

			/// <summary>
			/// Hands the two pcurves to BRepOffsetTrim to build a canonical 3D curve with matching
			/// pcurves, then rejects incomplete or too-short results. On each failure path checked
			/// here the out values are reset to null. When the builder itself returns false, its
			/// outputs and reason pass through as it set them. Exceptions become a reason string.
			/// </summary>
			private static bool TryRebuildHistoryBatchSectionFromPCurves(Face face1, Face face2,
				ICurve2D firstPcurve, ICurve2D secondPcurve, double tolerance,
				out ICurve curve3D, out ICurve2D rebuiltFirstPcurve, out ICurve2D rebuiltSecondPcurve, out string reason)
			{
				curve3D = null;
				rebuiltFirstPcurve = null;
				rebuiltSecondPcurve = null;
				reason = null;
				if (face1?.Surface == null || face2?.Surface == null || firstPcurve == null || secondPcurve == null)
				{
					reason = "missing face pcurve context";
					return false;
				}

				try
				{
					double surfaceTolerance = PcurveSurfaceConsistencyTolerance(tolerance);
					if (!BRepOffsetTrim.TryBuildCanonicalCurveFromStoredPCurves(
						face1, firstPcurve, face2, secondPcurve, surfaceTolerance,
						out curve3D, out rebuiltFirstPcurve, out rebuiltSecondPcurve, out reason))
						return false;
					if (curve3D == null || rebuiltFirstPcurve == null || rebuiltSecondPcurve == null)
					{
						reason = "canonical pcurve rebuild returned incomplete edge";
						curve3D = null;
						rebuiltFirstPcurve = null;
						rebuiltSecondPcurve = null;
						return false;
					}
					// This uses the same length threshold as the caller, so a rebuild cannot
					// produce an edge the caller would then call degenerate.
					if (curve3D.Length <= Math.Max(tolerance * 0.01, Precision.eps))
					{
						reason = "canonical pcurve rebuild returned degenerate edge";
						curve3D = null;
						rebuiltFirstPcurve = null;
						rebuiltSecondPcurve = null;
						return false;
					}

					// The gaps are computed only for the trace and do not affect the return value.
					if (IsTraceThickEnabled())
					{
						IsPcurveConsistentWith3D(curve3D, face1, rebuiltFirstPcurve, tolerance, out double firstGap);
						IsPcurveConsistentWith3D(curve3D, face2, rebuiltSecondPcurve, tolerance, out double secondGap);
						TraceThick("GetRawOffset history batch canonical pcurve rebuild result curve=" +
							(curve3D?.GetType().Name ?? "null") +
							" firstPcurve=" + (rebuiltFirstPcurve?.GetType().Name ?? "null") +
							" secondPcurve=" + (rebuiltSecondPcurve?.GetType().Name ?? "null") +
							" firstGap=" + firstGap.ToString("R") +
							" secondGap=" + secondGap.ToString("R"));
					}
					return true;
				}
				catch (Exception ex)
				{
					reason = "canonical pcurve rebuild exception=" + ex.GetType().Name + ": " + ex.Message;
					curve3D = null;
					rebuiltFirstPcurve = null;
					rebuiltSecondPcurve = null;
					return false;
				}
			}

			/// <summary>
			/// Returns the largest 3D distance between a curve endpoint and the surface point at
			/// the matching pcurve endpoint, over both faces and both ends. A null curve gives
			/// positive infinity, so it fails any gap test. If every pair is skipped, the result is
			/// 0.
			/// </summary>
			private static double MaxSectionPcurveEndpointGapToCurve(ICurve curve3D, Face face1, ICurve2D firstPcurve, Face face2, ICurve2D secondPcurve)
			{
				if (curve3D == null)
					return double.PositiveInfinity;
				double maxGap = 0.0;
				AddSectionPcurveEndpointGap(face1, firstPcurve, curve3D.StartPoint, ref maxGap, true);
				AddSectionPcurveEndpointGap(face1, firstPcurve, curve3D.EndPoint, ref maxGap, false);
				AddSectionPcurveEndpointGap(face2, secondPcurve, curve3D.StartPoint, ref maxGap, true);
				AddSectionPcurveEndpointGap(face2, secondPcurve, curve3D.EndPoint, ref maxGap, false);
				return maxGap;
			}

			/// <summary>
			/// Raises maxGap to the distance between curveEndpoint and the surface point at the
			/// pcurve's start or end, chosen by start. A null surface, a null pcurve or an
			/// exception during evaluation leaves maxGap unchanged.
			/// </summary>
			private static void AddSectionPcurveEndpointGap(Face face, ICurve2D pcurve, GeoPoint curveEndpoint, ref double maxGap, bool start)
			{
				if (face?.Surface == null || pcurve == null)
					return;
				try
				{
					GeoPoint2D uv = start ? pcurve.StartPoint : pcurve.EndPoint;
					double gap = face.Surface.PointAt(uv) | curveEndpoint;
					if (gap > maxGap)
						maxGap = gap;
				}
				catch { }
			}

			/// <summary>
			/// Works only when the 3D curve is an InterpolatedDualSurfaceCurve whose pcurves on
			/// both faces are its ProjectedCurve type; otherwise it returns false so the caller
			/// falls back. CloneTrimmed trims over the ascending range and yields matching pcurves.
			/// When start &gt; end, all three curves are reversed together so their directions stay
			/// consistent.
			/// </summary>
			private static bool TryTrimDualSectionWithPCurves(Edge section, Face face1, Face face2,
				double startParameter, double endParameter,
				out ICurve trimmed, out ICurve2D firstPcurve, out ICurve2D secondPcurve)
			{
				trimmed = null;
				firstPcurve = null;
				secondPcurve = null;
				try
				{
					var dualCurve = section?.Curve3D as InterpolatedDualSurfaceCurve;
					if (dualCurve == null)
						return false;
					var first = section.Curve2D(face1) as InterpolatedDualSurfaceCurve.ProjectedCurve;
					var second = section.Curve2D(face2) as InterpolatedDualSurfaceCurve.ProjectedCurve;
					if (first == null || second == null)
						return false;
					double start = Math.Min(startParameter, endParameter);
					double end = Math.Max(startParameter, endParameter);
					// Spans of 1e-10 or less are refused before CloneTrimmed is called.
					if (end - start <= 1.0e-10)
						return false;
					trimmed = dualCurve.CloneTrimmed(start, end, first, second, out firstPcurve, out secondPcurve);
					if (trimmed == null || firstPcurve == null || secondPcurve == null)
						return false;
					if (startParameter > endParameter)
					{
						trimmed.Reverse();
						firstPcurve.Reverse();
						secondPcurve.Reverse();
					}
					return true;
				}
				catch (Exception ex)
				{
					// An exception is traced and turned into false with all outputs cleared, the
					// same state the caller sees for an unsupported curve.
					TraceThick("GetRawOffset history batch dual trim failed: " + ex.GetType().Name + ": " + ex.Message);
					trimmed = null;
					firstPcurve = null;
					secondPcurve = null;
					return false;
				}
			}

			/// <summary>
			/// Trims the edge's stored pcurve on face with the same normalized parameters used for
			/// the 3D curve, reverses it for a descending span, and shifts it into the face's
			/// periodic domain. Returns null when nothing is stored, when the uv endpoints
			/// coincide, when the result disagrees with trimmed3D, or when anything throws. The
			/// consistency check catches a stored pcurve whose parameters do not follow the 3D
			/// curve's.
			/// </summary>
			private static ICurve2D TryTrimSectionPcurveOnFace(Edge section, Face face,
				double startParameter, double endParameter, ICurve trimmed3D, double tolerance)
			{
				if (section == null || face?.Surface == null || trimmed3D == null)
					return null;
				try
				{
					ICurve2D raw = section.Curve2D(face);
					if (raw == null)
						return null;
					double start = Math.Min(startParameter, endParameter);
					double end = Math.Max(startParameter, endParameter);
					// A span covering all of [0,1] within 1e-7 is cloned instead of trimmed; for
					// example 0.00000005 to 0.99999995 keeps the full pcurve.
					ICurve2D trimmed = start <= 1.0e-07 && end >= 1.0 - 1.0e-07 ?
						raw.Clone() : raw.Trim(start, end);
					if (trimmed == null)
						return null;
					if (startParameter > endParameter)
						trimmed.Reverse();
					try
					{
						// A failed periodic shift is ignored; the consistency check below decides
						// whether the pcurve is kept.
						SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), trimmed);
					}
					catch { }

					GeoPoint2D p0 = trimmed.StartPoint;
					GeoPoint2D p1 = trimmed.EndPoint;
					// Coincident uv endpoints would give a closed or collapsed pcurve, which
					// cannot serve a two-vertex section.
					if ((p0 | p1) <= Math.Max(tolerance * 0.01, Precision.eps))
						return null;
					if (!IsPcurveConsistentWith3D(trimmed3D, face, trimmed, tolerance, out double gap))
						return null;
					return trimmed;
				}
				catch { }

				return null;
			}

			/// <summary>
			/// If both paves are valid, returns their mean; for example 0.3 and 0.5 give 0.4. If
			/// one is valid, returns that one alone; if neither is, returns NaN. Clamping pulls in
			/// values that lie up to 1e-7 outside [0,1].
			/// </summary>
			private static double AverageSectionParameter(BRepSectionBoundaryPave first, BRepSectionBoundaryPave second)
			{
				bool firstValid = first != null && IsValidUnitParameter(first.SectionParameter);
				bool secondValid = second != null && IsValidUnitParameter(second.SectionParameter);
				if (firstValid && secondValid)
					return Clamp01((first.SectionParameter + second.SectionParameter) * 0.5);
				if (firstValid)
					return Clamp01(first.SectionParameter);
				if (secondValid)
					return Clamp01(second.SectionParameter);
				return double.NaN;
			}

			/// <summary>
			/// Accepts finite values within [0,1] widened by 1e-7 on each side. NaN and infinities
			/// fail, which is how a NaN from AverageSectionParameter gets rejected.
			/// </summary>
			private static bool IsValidUnitParameter(double parameter)
			{
				return !double.IsNaN(parameter) &&
					!double.IsInfinity(parameter) &&
					parameter >= -1.0e-07 &&
					parameter <= 1.0 + 1.0e-07;
			}

			/// <summary>
			/// Projects the 3D curve onto the face, first as a ProjectedCurve over the face extent,
			/// then through the surface's GetProjectedCurve. Each attempt shifts the result into
			/// the periodic domain, replaces its endpoints with refined projections of the 3D
			/// endpoints, and keeps it only if it agrees with the 3D curve. An inconsistent or
			/// throwing first attempt falls through to the second, but coincident uv endpoints
			/// return null at once.
			/// </summary>
			private static ICurve2D ProjectSectionCurveOnFace(Face face, ICurve curve, double tolerance)
			{
				if (face?.Surface == null || curve == null)
					return null;
				try
				{
					ICurve2D projected = new ProjectedCurve(curve, face.Surface, true, face.Area.GetExtent(), tolerance);
					try
					{
						SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), projected);
					}
					catch { }
					// Setting the endpoints from projected 3D endpoints makes the pcurve end
					// exactly where the vertices are placed later.
					GeoPoint2D start = ProjectPointOnFace(face, curve.StartPoint);
					GeoPoint2D end = ProjectPointOnFace(face, curve.EndPoint);
					if ((start | end) <= Math.Max(tolerance * 0.01, Precision.eps))
						return null;
					projected.StartPoint = start;
					projected.EndPoint = end;
					if (IsPcurveConsistentWith3D(curve, face, projected, tolerance, out _))
						return projected;
				}
				catch { }

				try
				{
					var projected = face.Surface.GetProjectedCurve(curve, tolerance);
					if (projected == null)
						return null;
					try
					{
						SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), projected);
					}
					catch { }
					GeoPoint2D start = ProjectPointOnFace(face, curve.StartPoint);
					GeoPoint2D end = ProjectPointOnFace(face, curve.EndPoint);
					if ((start | end) <= Math.Max(tolerance * 0.01, Precision.eps))
						return null;
					projected.StartPoint = start;
					projected.EndPoint = end;
					return IsPcurveConsistentWith3D(curve, face, projected, tolerance, out _) ? projected : null;
				}
				catch { }

				return null;
			}

			/// <summary>
			/// Maps a 3D point to uv with PositionOf, shifts the result into the face's periodic
			/// extent, and refines it. If the shift or the refinement fails, the earlier uv is
			/// kept. face.Surface must be non-null, and exceptions from PositionOf reach the
			/// caller.
			/// </summary>
			private static GeoPoint2D ProjectPointOnFace(Face face, GeoPoint point)
			{
				var uv = face.Surface.PositionOf(point);
				try
				{
					SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), ref uv);
				}
				catch { }
				try
				{
					uv = RefineProjectedPointOnFace(face, point, uv);
				}
				catch { }
				return uv;
			}

			/// <summary>
			/// Refines uv by Gauss-Newton so that Surface.PointAt(uv) approaches point, taking at
			/// most 12 steps. A step is accepted only if it lowers the distance by more than
			/// Precision.eps, so the result is never farther from point than start. If the extent
			/// or the first evaluation fails, start is returned.
			/// </summary>
			private static GeoPoint2D RefineProjectedPointOnFace(Face face, GeoPoint point, GeoPoint2D start)
			{
				if (face?.Surface == null)
					return start;
				BoundingRect rect;
				try
				{
					rect = face.Area.GetExtent();
				}
				catch
				{
					return start;
				}

				GeoPoint2D best = start;
				double bestDistance;
				try
				{
					bestDistance = face.Surface.PointAt(best) | point;
				}
				catch
				{
					return start;
				}

				GeoPoint2D current = best;
				for (int iteration = 0; iteration < 12; iteration++)
				{
					GeoPoint surfacePoint;
					GeoVector du;
					GeoVector dv;
					try
					{
						face.Surface.DerivationAt(current, out surfacePoint, out du, out dv);
					}
					catch
					{
						break;
					}

					// Solves the 2x2 normal equations [du·du du·dv; du·dv dv·dv]·(Δu,Δv) = −(r·du,
					// r·dv) by Cramer's rule, where r is the surface point minus the target. A
					// near-zero determinant, from parallel or vanishing derivatives, stops the
					// loop.
					GeoVector residual = surfacePoint - point;
					double a11 = du * du;
					double a12 = du * dv;
					double a22 = dv * dv;
					double b1 = -(residual * du);
					double b2 = -(residual * dv);
					double det = a11 * a22 - a12 * a12;
					if (Math.Abs(det) <= Precision.eps)
						break;

					double deltaU = (b1 * a22 - a12 * b2) / det;
					double deltaV = (a11 * b2 - a12 * b1) / det;
					if (double.IsNaN(deltaU) || double.IsNaN(deltaV) || double.IsInfinity(deltaU) || double.IsInfinity(deltaV))
						break;

					// Steps are capped at a quarter of the face extent in each direction, treating
					// the extent as at least 1. A width of 2π gives a cap of about 1.571, and a
					// width of 0.5 gives 0.25. This limits overshoot from a poor linearization.
					double width = Math.Abs(rect.Right - rect.Left);
					double height = Math.Abs(rect.Top - rect.Bottom);
					double maxStepU = Math.Max(width, 1.0) * 0.25;
					double maxStepV = Math.Max(height, 1.0) * 0.25;
					if (Math.Abs(deltaU) > maxStepU)
						deltaU = Math.Sign(deltaU) * maxStepU;
					if (Math.Abs(deltaV) > maxStepV)
						deltaV = Math.Sign(deltaV) * maxStepV;
					// Both components at 1e-12 or less count as convergence.
					if (Math.Abs(deltaU) <= 1.0e-12 && Math.Abs(deltaV) <= 1.0e-12)
						break;

					GeoPoint2D next = new GeoPoint2D(current.x + deltaU, current.y + deltaV);
					try
					{
						SurfaceHelper.AdjustPeriodic(face.Surface, rect, ref next);
					}
					catch { }
					// Clamping applies only along directions with nonzero extent and runs after
					// the periodic shift, keeping the iterate inside the face's domain.
					if (width > Precision.eps)
					{
						if (next.x < rect.Left) next.x = rect.Left;
						if (next.x > rect.Right) next.x = rect.Right;
					}
					if (height > Precision.eps)
					{
						if (next.y < rect.Bottom) next.y = rect.Bottom;
						if (next.y > rect.Top) next.y = rect.Top;
					}

					double nextDistance;
					try
					{
						nextDistance = face.Surface.PointAt(next) | point;
					}
					catch
					{
						break;
					}
					// The negated comparison also ends the loop when nextDistance is NaN.
					if (!(nextDistance + Precision.eps < bestDistance))
						break;
					best = next;
					bestDistance = nextDistance;
					current = next;
				}
				return best;
			}

			/// <summary>
			/// Picks the start and end pave pairs from candidate's paves on the two faces, limited
			/// to the given loops, and returns them as IxviToBoundarySplitPaves for
			/// TryPrepareHistoryBatchSectionVertices. It rejects a span whose start and end share a
			/// pave on either face. It also rejects one whose paired points lie farther apart than
			/// BoundaryPaveFusionTolerance.
			/// </summary>
			private static bool TrySelectPairedBoundarySplitPaves(Face face1, Face face2, Edge section, BRepSectionEdgeCandidate candidate,
				System.Collections.Generic.IReadOnlyList<Edge> firstLoop, System.Collections.Generic.IReadOnlyList<Edge> secondLoop,
				double tolerance, out IxviToBoundarySplitPaves firstPaves, out IxviToBoundarySplitPaves secondPaves, out string reason)
			{
				firstPaves = null;
				secondPaves = null;
				reason = null;
				if (face1 == null || face2 == null || section == null || candidate == null)
				{
					reason = "missing paired pave inputs";
					return false;
				}
				if (!TrySelectBoundaryPavePairSpan(face1, face2, candidate.FirstBoundaryPaves, candidate.SecondBoundaryPaves, firstLoop, secondLoop,
					tolerance, out var firstStart, out var secondStart, out double startDistance, out var firstEnd, out var secondEnd, out double endDistance))
				{
					reason = "could not pair distinct endpoint paves";
					return false;
				}
				// If one pave served as both start and end on a face, the section would have zero
				// length.
				if (ReferenceEquals(firstStart, firstEnd) || ReferenceEquals(secondStart, secondEnd))
				{
					reason = "paired endpoint paves are not distinct firstCount=" +
						(candidate.FirstBoundaryPaves?.Count ?? 0) +
						" secondCount=" + (candidate.SecondBoundaryPaves?.Count ?? 0) +
						" start=" + DescribeBoundaryPavePair(firstStart, secondStart, startDistance) +
						" end=" + DescribeBoundaryPavePair(firstEnd, secondEnd, endDistance);
					return false;
				}

				// At each end, the two faces' pave points must lie within the fusion tolerance of
				// each other in 3D.
				double allowedEndpointGap = BoundaryPaveFusionTolerance(tolerance);
				if (startDistance > allowedEndpointGap || endDistance > allowedEndpointGap)
				{
					reason = "paired paves are too far apart start=" + startDistance.ToString("R") + " end=" + endDistance.ToString("R") +
						" allowed=" + allowedEndpointGap.ToString("R");
					return false;
				}

				firstPaves = new IxviToBoundarySplitPaves { StartPave = firstStart, EndPave = firstEnd };
				secondPaves = new IxviToBoundarySplitPaves { StartPave = secondStart, EndPave = secondEnd };
				// Each mismatch is the clamped parameter difference between the two faces' paves
				// at one end, logged beside its 3D distance.
				TraceThick("GetRawOffset history batch selected paired paves startFirst=" + firstStart.SectionParameter.ToString("R") +
					" startSecond=" + secondStart.SectionParameter.ToString("R") +
					" startMismatch=" + Math.Abs(Clamp01(firstStart.SectionParameter) - Clamp01(secondStart.SectionParameter)).ToString("R") +
					" startDistance=" + startDistance.ToString("R") +
					" endFirst=" + firstEnd.SectionParameter.ToString("R") +
					" endSecond=" + secondEnd.SectionParameter.ToString("R") +
					" endMismatch=" + Math.Abs(Clamp01(firstEnd.SectionParameter) - Clamp01(secondEnd.SectionParameter)).ToString("R") +
					" endDistance=" + endDistance.ToString("R"));
				return true;
			}

			/// <summary>
			/// Matches each usable first-face pave with each usable second-face pave whose 3D
			/// points lie within BoundaryPaveFusionTolerance. It then searches all ordered pairs of
			/// matches for the best start/end combination. It returns false when there are fewer
			/// than two matches, or when no combination has distinct paves and distinct parameters
			/// on both faces.
			/// </summary>
			private static bool TrySelectBoundaryPavePairSpan(Face face1, Face face2,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> firstCandidates,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> secondCandidates,
				System.Collections.Generic.IReadOnlyList<Edge> firstLoop,
				System.Collections.Generic.IReadOnlyList<Edge> secondLoop,
				double tolerance,
				out BRepSectionBoundaryPave firstStart,
				out BRepSectionBoundaryPave secondStart,
				out double startDistance,
				out BRepSectionBoundaryPave firstEnd,
				out BRepSectionBoundaryPave secondEnd,
				out double endDistance)
			{
				firstStart = null;
				secondStart = null;
				firstEnd = null;
				secondEnd = null;
				startDistance = double.PositiveInfinity;
				endDistance = double.PositiveInfinity;
				if (firstCandidates == null || secondCandidates == null)
					return false;

				double allowedDistance = BoundaryPaveFusionTolerance(tolerance);
				// This divisor is at least tolerance and eps, so normalizedDistance stays finite
				// and is at most 1 for every admitted pair.
				double scaleTolerance = Math.Max(allowedDistance, Math.Max(tolerance, Precision.eps));
				var matched = new System.Collections.Generic.List<IxviToBoundaryPavePair>();
				for (int firstIndex = 0; firstIndex < firstCandidates.Count; firstIndex++)
				{
					var first = firstCandidates[firstIndex];
					if (!IsUsableBoundaryPave(first, face1, firstLoop) || !TryBoundaryPavePoint(first, out GeoPoint firstPoint))
						continue;
					for (int secondIndex = 0; secondIndex < secondCandidates.Count; secondIndex++)
					{
						var second = secondCandidates[secondIndex];
						if (!IsUsableBoundaryPave(second, face2, secondLoop) || !TryBoundaryPavePoint(second, out GeoPoint secondPoint))
							continue;

						double distance = firstPoint | secondPoint;
						if (distance > allowedDistance)
							continue;
						double firstSection = Clamp01(first.SectionParameter);
						double secondSection = Clamp01(second.SectionParameter);
						double commonSection = (firstSection + secondSection) * 0.5;
						double sectionMismatch = Math.Abs(firstSection - secondSection);
						double normalizedDistance = distance / scaleTolerance;
						// StartScore favors a low common parameter and EndScore a high one; the
						// mismatch between faces weighs 0.25 and the normalized distance 0.05. For
						// example, parameters 0.04 and 0.06 at normalized distance 0.2 give
						// StartScore 0.05+0.005+0.01=0.065 and EndScore 0.95+0.005+0.01=0.965.
						matched.Add(new IxviToBoundaryPavePair
						{
							First = first,
							Second = second,
							Distance = distance,
							StartScore = commonSection + sectionMismatch * 0.25 + normalizedDistance * 0.05,
							EndScore = (1.0 - commonSection) + sectionMismatch * 0.25 + normalizedDistance * 0.05
						});
					}
				}
				if (matched.Count < 2)
				{
					TraceBoundaryPavePairFailure("not enough coincident pave pairs", face1, face2, firstCandidates, secondCandidates, allowedDistance);
					return false;
				}

				IxviToBoundaryPavePair best = null;
				IxviToBoundaryPavePair worst = null;
				double bestScore = double.PositiveInfinity;
				const double minSectionMismatch = 1.0e-7;
				// Here i is the start match and j the end match. Combinations that share a pave,
				// or whose parameters on either face differ by 1e-7 or less, are skipped.
				// Subtracting 0.05 times the smaller span favors longer spans. For example, the
				// start above with an end match at 0.95/0.95 and zero distance (EndScore 0.05) has
				// span min(0.91,0.89)=0.89 and scores 0.065+0.05−0.0445=0.0705. Nothing forces
				// start parameters below end ones; the scores only favor that order.
				for (int i = 0; i < matched.Count; i++)
				{
					var minPair = matched[i];
					for (int j = 0; j < matched.Count; j++)
					{
						if (i == j)
							continue;
						var maxPair = matched[j];
						if (ReferenceEquals(minPair.First, maxPair.First) || ReferenceEquals(minPair.Second, maxPair.Second))
							continue;

						double firstMismatch = Math.Abs(Clamp01(maxPair.First.SectionParameter) - Clamp01(minPair.First.SectionParameter));
						double secondMismatch = Math.Abs(Clamp01(maxPair.Second.SectionParameter) - Clamp01(minPair.Second.SectionParameter));
						if (firstMismatch <= minSectionMismatch || secondMismatch <= minSectionMismatch)
							continue;

						double spanPenalty = Math.Min(firstMismatch, secondMismatch);
						double score = minPair.StartScore + maxPair.EndScore - spanPenalty * 0.05;
						if (score < bestScore)
						{
							bestScore = score;
							best = minPair;
							worst = maxPair;
						}
					}
				}
				if (best == null || worst == null)
				{
					TraceBoundaryPavePairFailure("no distinct start/end pave span", face1, face2, firstCandidates, secondCandidates, allowedDistance);
					return false;
				}

				// best holds the start pair and worst holds the end pair.
				firstStart = best.First;
				secondStart = best.Second;
				startDistance = best.Distance;
				firstEnd = worst.First;
				secondEnd = worst.Second;
				endDistance = worst.Distance;
				return true;
			}

			/// <summary>
			/// Writes this diagnostic dump only when TraceHistoryBatchCandidatesEnabled is on.
			/// Exceptions are swallowed so tracing cannot change the selection result.
			/// </summary>
			private static void TraceBoundaryPavePairFailure(string reason, Face face1, Face face2,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> firstCandidates,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> secondCandidates,
				double allowed)
			{
				if (!TraceHistoryBatchCandidatesEnabled())
					return;
				try
				{
					TraceThick("GetRawOffset history batch pair paves failed: " + reason +
						" allowed=" + allowed.ToString("R") +
						" firstCount=" + (firstCandidates != null ? firstCandidates.Count : 0) +
						" secondCount=" + (secondCandidates != null ? secondCandidates.Count : 0) +
						" faces=" + (face1?.Surface?.GetType().Name ?? "null") + "/" + (face2?.Surface?.GetType().Name ?? "null"));
					TraceBoundaryPaveSet("first", firstCandidates, secondCandidates);
					TraceBoundaryPaveSet("second", secondCandidates, firstCandidates);
				}
				catch { }
			}

			/// <summary>
			/// Traces at most the first 12 paves of the set, each with its distance to the nearest
			/// pave of the other set. nearest stays positive infinity when this pave, or every
			/// other pave, has no point.
			/// </summary>
			private static void TraceBoundaryPaveSet(string label,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> paves,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> otherPaves)
			{
				if (paves == null)
					return;
				int count = Math.Min(paves.Count, 12);
				for (int i = 0; i < count; i++)
				{
					var pave = paves[i];
					double nearest = double.PositiveInfinity;
					if (TryBoundaryPavePoint(pave, out GeoPoint point) && otherPaves != null)
					{
						for (int j = 0; j < otherPaves.Count; j++)
						{
							if (TryBoundaryPavePoint(otherPaves[j], out GeoPoint otherPoint))
							{
								double distance = point | otherPoint;
								if (distance < nearest)
									nearest = distance;
							}
						}
					}

					TraceThick("GetRawOffset history batch " + label + "Pave[" + i.ToString() + "] " +
						DescribeBoundaryPaveWithPoint(pave) + " nearestOther=" + nearest.ToString("R"));
				}
			}

			/// <summary>
			/// The "R" format prints doubles in round-trip form, so logged values can be compared
			/// exactly.
			/// </summary>
			private static string DescribeBoundaryPavePair(BRepSectionBoundaryPave first, BRepSectionBoundaryPave second, double distance)
			{
				return "[" + DescribeBoundaryPave(first) + "|" + DescribeBoundaryPave(second) + " d=" + distance.ToString("R") + "]";
			}

			private static string DescribeBoundaryPave(BRepSectionBoundaryPave pave)
			{
				if (pave == null)
					return "null";
				return (pave.BoundaryEdge?.Curve3D?.GetType().Name ?? "null") +
					" sp=" + pave.SectionParameter.ToString("R") +
					" bp=" + pave.BoundaryParameter.ToString("R");
			}

			private static string DescribeBoundaryPaveWithPoint(BRepSectionBoundaryPave pave)
			{
				if (pave == null)
					return "null";
				string point = "p=null";
				if (TryBoundaryPavePoint(pave, out GeoPoint value))
					point = "p=" + value.x.ToString("R") + "," + value.y.ToString("R") + "," + value.z.ToString("R");
				return DescribeBoundaryPave(pave) + " " + point;
			}

			/// <summary>
			/// Single-end variant. The score is the sum of both paves' section-parameter distances
			/// to 0 (start) or to 1 (end), plus the 3D distance divided by tolerance. For example,
			/// at the start, parameters 0.02 and 0.03 at half a tolerance apart score
			/// 0.05+0.5=0.55. No distance cutoff applies, so it returns true whenever at least one
			/// usable pair has points; on ties the earlier pair is kept.
			/// </summary>
			private static bool TrySelectBoundaryPavePair(Face face1, Face face2,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> firstCandidates,
				System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> secondCandidates,
				System.Collections.Generic.IReadOnlyList<Edge> firstLoop,
				System.Collections.Generic.IReadOnlyList<Edge> secondLoop,
				bool start,
				double tolerance,
				out BRepSectionBoundaryPave bestFirst,
				out BRepSectionBoundaryPave bestSecond,
				out double bestDistance)
			{
				bestFirst = null;
				bestSecond = null;
				bestDistance = double.PositiveInfinity;
				if (firstCandidates == null || secondCandidates == null)
					return false;
				double bestScore = double.PositiveInfinity;
				for (int i = 0; i < firstCandidates.Count; i++)
				{
					var first = firstCandidates[i];
					if (!IsUsableBoundaryPave(first, face1, firstLoop) || !TryBoundaryPavePoint(first, out GeoPoint firstPoint))
						continue;
					for (int j = 0; j < secondCandidates.Count; j++)
					{
						var second = secondCandidates[j];
						if (!IsUsableBoundaryPave(second, face2, secondLoop) || !TryBoundaryPavePoint(second, out GeoPoint secondPoint))
							continue;
						double distance = firstPoint | secondPoint;
						double sectionPenalty = start ?
							Math.Abs(Clamp01(first.SectionParameter)) + Math.Abs(Clamp01(second.SectionParameter)) :
							Math.Abs(1.0 - Clamp01(first.SectionParameter)) + Math.Abs(1.0 - Clamp01(second.SectionParameter));
						double score = sectionPenalty + distance / Math.Max(tolerance, Precision.eps);
						if (score < bestScore)
						{
							bestScore = score;
							bestDistance = distance;
							bestFirst = first;
							bestSecond = second;
						}
					}
				}
				return bestFirst != null && bestSecond != null;
			}

			/// <summary>
			/// A pave is usable when it belongs to face by reference and has a boundary edge that
			/// is in loop; a null loop imposes no loop restriction.
			/// </summary>
			private static bool IsUsableBoundaryPave(BRepSectionBoundaryPave pave, Face face,
				System.Collections.Generic.IReadOnlyList<Edge> loop)
			{
				if (pave == null || !ReferenceEquals(pave.Face, face) || pave.BoundaryEdge == null)
					return false;
				return loop == null || loop.Contains(pave.BoundaryEdge);
			}

			private static int CountUsableBoundaryPaves(System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> paves, Face face,
				System.Collections.Generic.IReadOnlyList<Edge> loop)
			{
				if (paves == null)
					return 0;
				int count = 0;
				for (int i = 0; i < paves.Count; i++)
				{
					if (IsUsableBoundaryPave(paves[i], face, loop))
						count++;
				}
				return count;
			}

			/// <summary>
			/// Returns a new candidate whose pave lists are copies extended with extra paves, so
			/// candidate's own lists are not modified. For each face, endpoint paves from its open
			/// edge are added first, then boundary paves at the section's endpoints. A null
			/// candidate or a missing curve returns candidate unchanged.
			/// </summary>
			private static BRepSectionEdgeCandidate AugmentHistoryBatchSectionEndpointPaves(BRepSectionEdgeCandidate candidate,
				Edge firstOpenEdge, Edge secondOpenEdge, double tolerance)
			{
				if (candidate == null || candidate.Edge?.Curve3D == null)
					return candidate;

				// A null pave list starts as an empty copy.
				var firstPaves = new System.Collections.Generic.List<BRepSectionBoundaryPave>(candidate.FirstBoundaryPaves ?? Array.Empty<BRepSectionBoundaryPave>());
				var secondPaves = new System.Collections.Generic.List<BRepSectionBoundaryPave>(candidate.SecondBoundaryPaves ?? Array.Empty<BRepSectionBoundaryPave>());
				AddHistoryBatchOpenEdgeEndpointPaves(firstPaves, candidate.FirstFace, firstOpenEdge, candidate.Edge, tolerance);
				AddHistoryBatchOpenEdgeEndpointPaves(secondPaves, candidate.SecondFace, secondOpenEdge, candidate.Edge, tolerance);
				AddHistoryBatchSectionEndpointBoundaryPaves(firstPaves, candidate.FirstFace, candidate.Edge, tolerance);
				AddHistoryBatchSectionEndpointBoundaryPaves(secondPaves, candidate.SecondFace, candidate.Edge, tolerance);
				return new BRepSectionEdgeCandidate(
					candidate.FirstFace,
					candidate.SecondFace,
					candidate.Edge,
					candidate.MaxSurfaceGap,
					firstPaves,
					secondPaves);
			}
		}
		#endregion
	}
