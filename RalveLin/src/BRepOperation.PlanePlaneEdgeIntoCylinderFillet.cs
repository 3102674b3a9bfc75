/*
 * Rounds one straight edge between two planes, or between a plane and a linear extrusion parallel
 * to the edge, when one end of that edge already runs into a cylindrical face and the other end is
 * capped by a plane. A circular fillet cylinder is extruded from the planar end toward the
 * existing cylinder. A cubic NURBS transition face then joins the curve where the two cylinders
 * meet to a copy of that curve shifted back along the edge. The neighbouring faces are trimmed by
 * projected cut outlines, and the existing cylinder and its other support are given healed areas.
 * Every new boundary gets exact curves before the edges are shared and a shell is rebuilt from a
 * clone of the input. Any failed check returns null.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation: OctTree<BRepItem>
	{
		/// <summary>
		/// Returns the rebuilt shell, or null in three cases: the edge is not of the supported
		/// kind, not exactly one end meets an existing cylinder, or a construction or tolerance
		/// check fails. The radius must exceed Precision.eps. The three surface intersections and
		/// the pcurve projections are wrapped so that their exceptions become null results or
		/// fallbacks; other helper calls are not wrapped.
		/// </summary>
		private static Shell TryRoundPlanePlaneEdgeIntoExistingCylinderFilletLocally(
			Shell toRound,
			Edge edge,
			double radius)
		{
			// Tracing is on only when the environment variable holds the text 1, compared without
			// case. It gates the extra UV, residual and diagnostic output below.
			var traceExistingEndpoint = string.Equals(
				Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
				"1",
				StringComparison.OrdinalIgnoreCase);
			var existingEndpointStopwatch = traceExistingEndpoint ? Stopwatch.StartNew() : null;
			// Missing inputs and a radius at or below Precision.eps are rejected before any
			// geometry is touched.
			if (toRound == null || edge == null || radius <= Precision.eps)
				return null;

			// The edge must pass the straight-line test; the corner positions below come from its
			// two vertices.
			if (!TryGetRoundableStraightEdgeLine(edge, out var edgeLine))
				return null;

			bool primaryIsPlanar = edge.PrimaryFace?.Surface is PlaneSurface;
			bool secondaryIsPlanar = edge.SecondaryFace?.Surface is PlaneSurface;
			bool primaryIsExtrusion = edge.PrimaryFace?.Surface is SurfaceOfLinearExtrusion;
			bool secondaryIsExtrusion = edge.SecondaryFace?.Surface is SurfaceOfLinearExtrusion;

			// Supported pairs are both faces planar, or one plane with one
			// SurfaceOfLinearExtrusion in either role. Any other combination returns null,
			// including two extrusions or a null face.
			bool exactLineExtrusionCommon =
				((primaryIsPlanar && secondaryIsExtrusion) ||
				(secondaryIsPlanar && primaryIsExtrusion));
			bool planePlaneCommon = primaryIsPlanar && secondaryIsPlanar;
			if (!planePlaneCommon && !exactLineExtrusionCommon)
				return null;

			var corners = new[] { edge.Vertex1.Position, edge.Vertex2.Position };
			// The edge direction runs from Vertex1 to Vertex2. It is normalised in place and used
			// for the extrusion check and for finding the planar end face.
			var selectedDirection = corners[1] - corners[0];
			if (selectedDirection.IsNullVector())
				return null;
			selectedDirection.Norm();

			// At most one extrusion can be present here, because the face-pair test above rejects
			// two.
			var extrusionFace = edge.PrimaryFace?.Surface as SurfaceOfLinearExtrusion ??
				edge.SecondaryFace?.Surface as SurfaceOfLinearExtrusion;
			if (extrusionFace != null)
			{
				TraceFilletStep("linear-extrusion basis=" +
					(extrusionFace.BasisCurve == null ? "<null>" : extrusionFace.BasisCurve.GetType().Name) +
					" direction=" + extrusionFace.Direction);
				var extrusionDirection = extrusionFace.Direction;
				if (extrusionDirection.IsNullVector())
					return null;
				extrusionDirection.Norm();
				// The extrusion direction must be parallel to the edge in either sense. A |cos|
				// below 0.99999999 rejects, which allows roughly 1.4e-4 radians of misalignment.
				if (Math.Abs(extrusionDirection * selectedDirection) < 0.99999999)
					return null;
			}

			// Each face's inward direction is taken at the edge midpoint. filletTangentDistance
			// sets how far each contact lies from the edge along its inward vector.
			// filletCenterDistance multiplies the sum of both inward vectors to reach the centre.
			var edgeMidPoint = MidPoint(corners[0], corners[1]);
			if (!TryGetInwardDirectionOnAnyFace(edge.PrimaryFace, edge, edgeMidPoint, selectedDirection, out var primaryInward))
				return null;
			if (!TryGetInwardDirectionOnAnyFace(edge.SecondaryFace, edge, edgeMidPoint, selectedDirection, out var secondaryInward))
				return null;

			if (!TryGetPocketFilletDimensions(
				primaryInward,
				secondaryInward,
				radius,
				out var filletTangentDistance,
				out var filletCenterDistance))
				return null;

			// Working precision scales with the radius. Radius 2 gives 2e-5, unless Precision.eps
			// * 1000 is larger.
			double precision = Math.Max(radius * 1e-5, Precision.eps * 1000.0);
			TraceFilletStep("enter radius=" + radius.ToString("G17") + " edge=" +
				edge.Vertex1.Position.x.ToString("G6") + "," + edge.Vertex1.Position.y.ToString("G6") + "," + edge.Vertex1.Position.z.ToString("G6") +
				" -> " +
				edge.Vertex2.Position.x.ToString("G6") + "," + edge.Vertex2.Position.y.ToString("G6") + "," + edge.Vertex2.Position.z.ToString("G6"));

			// These hold the single corner where TryGetRoundCornerFacesFromShell recognises an
			// existing cylinder: the cylinder face, the two support faces with their inward
			// directions, and the two boundary edges found there.
			int existingEndpointIndex = -1;
			Face existingCylinderFace = null;
			Face sharedFace = null;
			Face otherSupportFace = null;
			GeoVector sharedInward = GeoVector.NullVector;
			GeoVector otherInward = GeoVector.NullVector;
			Edge sharedBoundaryEdge = null;
			Edge existingCylinderBoundaryEdge = null;
			for (int cornerIndex = 0; cornerIndex < 2; cornerIndex++)
			{
				if (!TryGetRoundCornerFacesFromShell(
					toRound,
					edge,
					corners[cornerIndex],
					out var candidateExistingFace,
					out var candidateSharedFace,
					out var candidateOtherFace,
					out var candidateSharedInward,
					out var candidateOtherInward,
					out var candidateSharedBoundaryEdge,
					out var candidateExistingBoundaryEdge))
					continue;

				// A second matching corner makes the case ambiguous, so the method gives up rather
				// than choosing an end.
				if (existingEndpointIndex >= 0)
					return null;

				existingEndpointIndex = cornerIndex;
				existingCylinderFace = candidateExistingFace;
				sharedFace = candidateSharedFace;
				otherSupportFace = candidateOtherFace;
				sharedInward = candidateSharedInward;
				otherInward = candidateOtherInward;
				sharedBoundaryEdge = candidateSharedBoundaryEdge;
				existingCylinderBoundaryEdge = candidateExistingBoundaryEdge;
			}

			// Every part of the corner match must be present; otherwise no corner qualifies.
			if (existingEndpointIndex < 0 ||
				existingCylinderFace == null ||
				sharedFace == null ||
				otherSupportFace == null ||
				sharedBoundaryEdge == null ||
				existingCylinderBoundaryEdge == null)
			{
				TraceFilletStep("reject: no unique existing cylinder endpoint");
				return null;
			}

			TraceFilletStep(
				"existing cylinder endpoint=" + existingEndpointIndex +
				" cylinder=" + existingCylinderFace.Surface.GetType().Name +
				" common=" + sharedFace.Surface.GetType().Name +
				" other=" + otherSupportFace.Surface.GetType().Name +
				" boundary=" + existingCylinderBoundaryEdge.Curve3D.GetType().Name);

			// The opposite end, 1 minus the cylinder index, must be capped by a plane, and the
			// fillet starts there.
			int planarEndIndex = 1 - existingEndpointIndex;
			if (!TryGetPlanarEndFace(planarEndIndex, existingCylinderFace, out var planarEndFace))
			{
				TraceFilletStep("reject: no planar end face");
				return null;
			}

			TraceFilletStep("planar end face found");

			// fromPlaneToCylinderDirection points from the planar end toward the cylinder end. It
			// is the reverse of selectedDirection when the cylinder sits at Vertex1.
			var fromPlaneToCylinderPoint = corners[existingEndpointIndex];
			var otherEndpoint = corners[planarEndIndex];
			var fromPlaneToCylinderVector = fromPlaneToCylinderPoint - otherEndpoint;
			if (fromPlaneToCylinderVector.IsNullVector())
				return null;

			double edgeLength = fromPlaneToCylinderVector.Length;
			var fromPlaneToCylinderDirection = fromPlaneToCylinderVector.Normalized;

			// Initial contacts and centre lie in the cross-section through the planar end. The
			// primary/secondary pair uses the edge's inward vectors, while the shared/other pair
			// uses the inward vectors reported for the corner faces.
			GeoPoint primaryContactPoint =
				otherEndpoint + filletTangentDistance * primaryInward;
			GeoPoint secondaryContactPoint =
				otherEndpoint + filletTangentDistance * secondaryInward;
			GeoPoint filletCenter =
				otherEndpoint + filletCenterDistance * (primaryInward + secondaryInward);
			GeoPoint sharedContactPoint =
				otherEndpoint + filletTangentDistance * sharedInward;
			GeoPoint otherContactPoint =
				otherEndpoint + filletTangentDistance * otherInward;

			// With a linear extrusion, the pocket formula is replaced by an exact section fillet
			// at the planar end, which overwrites the centre and both shared/other contacts.
			// Primary and secondary contacts are then reassigned according to which edge face the
			// shared face is.
			if (extrusionFace != null)
			{
				if (!IxviToTryBuildExactLineExtrusionSectionFillet(
					extrusionFace,
					otherSupportFace,
					otherEndpoint,
					fromPlaneToCylinderDirection,
					sharedInward,
					otherInward,
					radius,
					precision,
					out filletCenter,
					out sharedContactPoint,
					out otherContactPoint))
				{
					TraceFilletStep("reject: exact line/extrusion section fillet failed");
					return null;
				}

				primaryContactPoint = (sharedFace == edge.PrimaryFace)
					? sharedContactPoint : otherContactPoint;
				secondaryContactPoint = (sharedFace == edge.SecondaryFace)
					? sharedContactPoint : otherContactPoint;
				TraceFilletStep("exact section contacts common=" + sharedContactPoint.ToString() +
					" other=" + otherContactPoint.ToString() +
					" center=" + filletCenter.ToString());
			}

			// The arc runs from the primary contact to the secondary contact. filletAxis is their
			// cross product, so filletArcRadial (axis × start vector) lies in the arc plane. It is
			// perpendicular to the start vector and on the side of the end vector, so a positive
			// sweep moves toward the secondary contact.
			var commonContactVector = primaryContactPoint - filletCenter;
			var otherContactVector = secondaryContactPoint - filletCenter;
			if (commonContactVector.IsNullVector() || otherContactVector.IsNullVector())
				return null;

			var filletAxis = commonContactVector ^ otherContactVector;
			if (filletAxis.IsNullVector())
				return null;
			filletAxis.Norm();

			var filletArcRadial = filletAxis ^ commonContactVector;
			if (filletArcRadial.IsNullVector())
				return null;
			filletArcRadial.Norm();

			// The sweep is the angle between the two contact vectors, clamped into the domain of
			// acos. A sweep of about zero or of pi is rejected; contacts at right angles from the
			// centre give pi/2.
			double filletArcSweep = Math.Acos(Math.Max(-1.0, Math.Min(1.0, commonContactVector.Normalized * otherContactVector.Normalized)));
			if (filletArcSweep <= Precision.eps || filletArcSweep >= Math.PI)
				return null;

			// The arc plane passes through the centre and is spanned by the start vector and
			// filletArcRadial. The arc runs from angle 0 to the sweep with the requested radius.
			var filletArc = Ellipse.Construct();
			filletArc.SetArcPlaneCenterRadiusAngles(
				new Plane(filletCenter, commonContactVector, filletArcRadial),
				filletCenter,
				radius,
				0,
				filletArcSweep);

			// The fillet cylinder and the ray search both reach 1.5 times the larger radius beyond
			// the edge length. Radius 2 against an existing radius 3 gives 4.5.
			double candidateExtension = Math.Max(
				radius,
				((ICylinder)existingCylinderFace.Surface).Radius) * 1.5;
			// Each contact point is pushed along the edge toward the cylinder to find where that
			// support's fillet boundary reaches the existing cylinder. Both hits are required,
			// because they bound the transition on the two support faces.
			if (!TryApproximateSurfaceSupportedCurveWithProjectedBoundary(
				sharedContactPoint,
				sharedFace,
				"common selected plane",
				out var sharedCylinderPoint,
				traceExistingEndpoint))
				return null;
			if (!TryApproximateSurfaceSupportedCurveWithProjectedBoundary(
				otherContactPoint,
				otherSupportFace,
				"other selected support",
				out var otherCylinderPoint,
				traceExistingEndpoint))
				return null;
			TraceFilletStep("otherCylinderPoint=" +
				otherCylinderPoint.x.ToString("G6") + "," +
				otherCylinderPoint.y.ToString("G6") + "," +
				otherCylinderPoint.z.ToString("G6"));

			// The arc is extruded from its start point along the edge direction for the edge
			// length plus the extension. The fillet cylinder therefore runs through the existing
			// cylinder, and the two can be intersected.
			var filletCyl = Make3D.ExtrudeCurveToFace(
				filletArc,
				Line.TwoPoints(
					filletArc.StartPoint,
					filletArc.StartPoint +
					(edgeLength + candidateExtension) *
					fromPlaneToCylinderDirection));
			if (filletCyl == null || filletCyl.Surface == null)
				return null;

			// Most of these UVs only feed the trace below. filletCylEndUv and filletCylOtherEndUv
			// later tell the trimming helper where the transition must end on the fillet cylinder.
			var cornerCylinderUv = existingCylinderFace.Surface.PositionOf(fromPlaneToCylinderPoint);
			var sharedCylinderUv = existingCylinderFace.Surface.PositionOf(sharedCylinderPoint);
			var otherCylinderUv = existingCylinderFace.Surface.PositionOf(otherCylinderPoint);
			var filletSharedContactUv = filletCyl.Surface.PositionOf(sharedContactPoint);
			var filletOtherContactUv = filletCyl.Surface.PositionOf(otherContactPoint);
			var filletCylEndUv = filletCyl.Surface.PositionOf(sharedCylinderPoint);
			var filletCylOtherEndUv = filletCyl.Surface.PositionOf(otherCylinderPoint);
			if (traceExistingEndpoint)
			{
				TraceFilletStep("existing-cylinder uv corner=" + cornerCylinderUv.ToString() +
					" common=" + sharedCylinderUv.ToString() +
					" other=" + otherCylinderUv.ToString());
				TraceFilletStep("new-cylinder uv plane-common=" + filletSharedContactUv.ToString() +
					" plane-other=" + filletOtherContactUv.ToString() +
					" common=" + filletCylEndUv.ToString() +
					" other=" + filletCylOtherEndUv.ToString());
			}

			// The fillet domain is widened to contain the UVs of both cylinder hit points, each
			// first shifted by whole periods toward the domain. This lets the intersection search
			// cover the whole transition curve; the two hit points also seed it.
			var filletDomain = filletCyl.Domain;
			GeoPoint2D filletDomainParam = filletCyl.Surface.PositionOf(sharedCylinderPoint);
			SurfaceHelper.AdjustPeriodic(filletCyl.Surface, filletDomain, ref filletDomainParam);
			filletDomain.MinMax(filletDomainParam);
			filletDomainParam = filletCyl.Surface.PositionOf(otherCylinderPoint);
			SurfaceHelper.AdjustPeriodic(filletCyl.Surface, filletDomain, ref filletDomainParam);
			filletDomain.MinMax(filletDomainParam);
			var filletEndPoints = new List<GeoPoint> { sharedCylinderPoint, otherCylinderPoint };
			ICurve transitionRaw = null;
			// A throwing intersection is treated like a missing one, so the interpolated fallback
			// below still runs.
			try
			{
				transitionRaw = Surfaces.Intersect(
					filletCyl.Surface,
					filletDomain,
					existingCylinderFace.Surface,
					existingCylinderFace.Domain,
					filletEndPoints);
			}
			catch (Exception exception)
			{
				TraceFilletStep("fillet-cylinder intersection exception " +
					exception.GetType().Name + ": " + exception.Message);
				transitionRaw = null;
			}

			var transitionLower = (ICurve)null;
			if (transitionRaw != null)
			{
				TraceFilletStep("primary fillet-cylinder intersection=" +
					transitionRaw.GetType().Name);
				// The raw intersection can extend past the two hit points, so it is cut down to
				// the part between them, located through the fillet-cylinder UVs.
				transitionLower = IxviToTrimDualSurfaceCurveBetween(
					transitionRaw,
					filletCyl.Surface,
					filletCyl.Domain,
					filletCylEndUv,
					filletCylOtherEndUv,
					sharedCylinderPoint,
					otherCylinderPoint,
					precision);
				if (transitionLower == null)
					TraceFilletStep("primary fillet-cylinder intersection trim failed");
			}
			// This fallback runs when the intersection failed, threw or could not be trimmed. It
			// builds an interpolated intersection between the same two points and trims it the
			// same way. If that trim fails, the curve is only oriented to run from the shared hit
			// to the other hit.
			if (transitionLower == null)
			{
				var interpolatedTransitionRaw = IxviToTryBuildInterpolatedSurfaceIntersection(
					filletCyl.Surface,
					filletDomain,
					existingCylinderFace.Surface,
					existingCylinderFace.Domain,
					sharedCylinderPoint,
					otherCylinderPoint,
					precision);
				if (interpolatedTransitionRaw == null)
				{
					TraceFilletStep("reject: fillet-cylinder fallback intersection failed");
					return null;
				}
				TraceFilletStep("fillet-cylinder fallback intersection=" +
					interpolatedTransitionRaw.GetType().Name);
				transitionLower = IxviToTrimDualSurfaceCurveBetween(
					interpolatedTransitionRaw,
					filletCyl.Surface,
					filletCyl.Domain,
					filletCylEndUv,
					filletCylOtherEndUv,
					sharedCylinderPoint,
					otherCylinderPoint,
					precision);
				if (transitionLower == null)
				{
					transitionLower = IxviToOrientCurveBetweenEndpoints(
						interpolatedTransitionRaw,
						sharedCylinderPoint,
						otherCylinderPoint,
						precision);
				}
			}
			if (transitionLower == null)
			{
				TraceFilletStep("reject: fillet-cylinder intersection failed");
				return null;
			}
			transitionRaw = transitionLower;
			TraceFilletStep("fillet-cylinder intersection=" + transitionRaw.GetType().Name);

			// The boundary tolerance is twice the precision, capped at 1e-4 and floored at ten
			// times Precision.eps. Precision 2e-5 gives 4e-5, and precision 1e-3 gives 1e-4.
			double commonSupportBoundaryTolerance = Math.Max(
				Precision.eps * 10.0,
				Math.Min(
					Math.Abs(precision) * 2.0,
					0.0001));
			// The transition curve must carry both surfaces, because its parameter curve on the
			// existing cylinder is extracted from it next. Its clone becomes the upper edge of the
			// transition face.
			if (!(transitionRaw is IDualSurfaceCurve))
			{
				TraceFilletStep("reject: transition upper boundary is not dual-surface");
				return null;
			}
			var upperBoundaryCurve = transitionRaw.Clone();
			if (upperBoundaryCurve == null)
			{
				TraceFilletStep("reject: transition upper boundary clone failed");
				return null;
			}
			// Recovers the curve's pcurve on a surface equal to the existing cylinder within the
			// given tolerances. The residual and diagnostic are used only for tracing and the
			// rejection message.
			if (!IxviToTryGetDualSurfacePCurveOnEquivalentSurface(
				transitionRaw,
				existingCylinderFace.Surface,
				existingCylinderFace.Domain,
				Math.Max(Math.Abs(precision), Precision.eps * 10.0),
				commonSupportBoundaryTolerance,
				out var filletToExistingCommonSupportPCurve,
				out var filletToExistingCommonSupportDistance,
				out var filletToExistingCommonSupportDiagnostic))
			{
				TraceFilletStep("reject: transition upper boundary pcurve unavailable: " +
					filletToExistingCommonSupportDiagnostic);
				return null;
			}
			TraceFilletStep("transition upper boundary pcurve residual=" +
				filletToExistingCommonSupportDistance.ToString("G17"));

			// The | operator is the distance between points. The curve is kept if its start lies
			// at the shared hit and its end at the other hit. If the swapped pairing is closer,
			// the curve is reversed together with its pcurve. The worse endpoint distance must
			// then be finite and within tolerance.
			double filletCylinderSameEndpointError =
				Math.Max(
					upperBoundaryCurve.StartPoint | sharedCylinderPoint,
					upperBoundaryCurve.EndPoint | otherCylinderPoint);
			double filletCylinderReverseEndpointError =
				Math.Max(
					upperBoundaryCurve.StartPoint | otherCylinderPoint,
					upperBoundaryCurve.EndPoint | sharedCylinderPoint);
			if (filletCylinderReverseEndpointError < filletCylinderSameEndpointError)
			{
				upperBoundaryCurve.Reverse();
				filletToExistingCommonSupportPCurve.Reverse();
				filletCylinderSameEndpointError = filletCylinderReverseEndpointError;
			}
			if (!double.IsFinite(filletCylinderSameEndpointError) ||
				filletCylinderSameEndpointError > commonSupportBoundaryTolerance)
			{
				TraceFilletStep("reject: transition upper boundary endpoint error=" +
					filletCylinderSameEndpointError.ToString("G17"));
				return null;
			}

			// This is the length of the transition band along the edge: the radius difference, but
			// at least half the smaller radius, and at most 80 percent of the edge. Radius 2
			// against 3 gives max(1, 1) = 1. Radius 1 against 4 gives max(3, 0.5) = 3, which an
			// edge of length 2.5 cuts to 2. Ten precisions or less is degenerate.
			double transitionExistingRadius = ((ICylinder)existingCylinderFace.Surface).Radius;
			double transitionRadiusChange = Math.Abs(transitionExistingRadius - radius);
			double transitionLength = Math.Max(
				transitionRadiusChange,
				Math.Min(transitionExistingRadius, radius) * 0.5);
			transitionLength = Math.Min(transitionLength, edgeLength * 0.8);
			if (transitionLength <= precision * 10.0)
			{
				TraceFilletStep("reject: transition length is degenerate");
				return null;
			}

			// The upper curve is sampled at 257 even parameters 0, 1/256, …, 1. Each sample adds
			// one point to each of four rows: the lower point, two inner control points and the
			// upper point.
			const int transitionBoundarySamples = 256;
			double[] transitionBoundaryParameters =
				new double[transitionBoundarySamples + 1];
			var baseRows = new GeoPoint[4][];
			for (int rowIndex = 0; rowIndex < baseRows.Length; rowIndex++)
				baseRows[rowIndex] =
					new GeoPoint[transitionBoundarySamples + 1];
			var exactRowUv =
				new GeoPoint2D[transitionBoundarySamples + 1];
			var filletRowUv =
				new GeoPoint2D[transitionBoundarySamples + 1];
			double existingBoundaryResidual = 0.0;
			GeoPoint2D previousCylinderUv = GeoPoint2D.Invalid;
			GeoPoint2D previousFilletUv = GeoPoint2D.Invalid;
			for (int boundarySample = 0;
				boundarySample <= transitionBoundarySamples;
				boundarySample++)
			{
				double boundaryU =
					boundarySample / (double)transitionBoundarySamples;
				transitionBoundaryParameters[boundarySample] = boundaryU;
				GeoPoint upperPoint =
					upperBoundaryCurve.PointAt(boundaryU);
				var cylinderUv =
					filletToExistingCommonSupportPCurve.PointAt(boundaryU);
				// Each UV after the first is shifted by whole periods to lie next to the previous
				// sample, so a row never jumps across the seam of the periodic surface.
				if (boundarySample > 0)
				{
					IxviToAlignPeriodicToReference(
						existingCylinderFace.Surface,
						previousCylinderUv,
						ref cylinderUv);
				}
				previousCylinderUv = cylinderUv;
				exactRowUv[boundarySample] = cylinderUv;
				// Tracks the worst distance between the pcurve's surface point and the 3D sample;
				// it is checked against the boundary tolerance after the loop.
				existingBoundaryResidual = Math.Max(
					existingBoundaryResidual,
					existingCylinderFace.Surface.PointAt(cylinderUv) | upperPoint);

				// The lower point is the upper point moved back toward the planar end by the
				// transition length. The fillet cylinder is extruded along that same direction, so
				// the lower point lies on the same ruling of that cylinder.
				GeoPoint lowerPoint =
					upperPoint - transitionLength *
					fromPlaneToCylinderDirection;
				var filletUv =
					filletCyl.Surface.PositionOf(lowerPoint);
				if (boundarySample > 0)
				{
					IxviToAlignPeriodicToReference(
						filletCyl.Surface,
						previousFilletUv,
						ref filletUv);
				}
				previousFilletUv = filletUv;
				filletRowUv[boundarySample] = filletUv;

				// existingUpperDerivative is the edge direction projected into the existing
				// cylinder's tangent plane, normalised and turned toward the cylinder end. It sets
				// the cross-direction tangent at the upper row, so the transition meets the
				// existing cylinder along its tangent plane.
				var cylinderAxisNormal =
					existingCylinderFace.Surface.GetNormal(cylinderUv);
				if (cylinderAxisNormal.IsNullVector())
				{
					TraceFilletStep("reject: transition existing-cylinder normal failed");
					return null;
				}
				cylinderAxisNormal.Norm();
				var existingUpperDerivative =
					fromPlaneToCylinderDirection -
					fromPlaneToCylinderDirection * cylinderAxisNormal *
					cylinderAxisNormal;
				if (existingUpperDerivative.IsNullVector())
				{
					TraceFilletStep("reject: transition upper derivative failed");
					return null;
				}
				existingUpperDerivative.Norm();
				if (existingUpperDerivative * fromPlaneToCylinderDirection < 0.0)
					existingUpperDerivative =
						-existingUpperDerivative;

				// At the first sample (shared support) the edge direction is checked against the
				// cylinder normal; with an extrusion, the last sample (linear support) is checked
				// too. Tangent within 1e-6 uses the edge direction itself. Otherwise the third
				// control point collapses onto the upper point, giving a zero end tangent there.
				bool useUpperPointForMiddleRow = false;
				bool isCommonSupportRow = boundarySample == 0;
				bool isLinearSupportRow =
					exactLineExtrusionCommon &&
					boundarySample == transitionBoundarySamples;
				if (isCommonSupportRow || isLinearSupportRow)
				{
					double tangentialError = Math.Abs(
						fromPlaneToCylinderDirection * cylinderAxisNormal);
					TraceFilletStep(
						(isCommonSupportRow
							? "common-support"
							: "linear-support") +
						" cylinder tangent dot=" +
						tangentialError.ToString("G17"));
					if (tangentialError <= 1e-6)
					{
						existingUpperDerivative =
							fromPlaneToCylinderDirection;
					}
					else
					{
						useUpperPointForMiddleRow = true;
					}
				}

				// These are the cubic Bezier control points across the band. Row 1 lies a third of
				// the length ahead of the lower point along the fillet ruling, tangent to the
				// fillet cylinder. Row 2 lies a third behind the upper point along
				// existingUpperDerivative. With length 1 both inner points sit 1/3 from their
				// ends.
				baseRows[0][boundarySample] = lowerPoint;
				baseRows[1][boundarySample] = lowerPoint +
					(transitionLength / 3.0) * fromPlaneToCylinderDirection;
				baseRows[2][boundarySample] = useUpperPointForMiddleRow
					? upperPoint
					: upperPoint -
						(transitionLength / 3.0) * existingUpperDerivative;
				baseRows[3][boundarySample] = upperPoint;
			}
			// The upper pcurve must have stayed on the existing cylinder within the boundary
			// tolerance at every sample.
			if (!double.IsFinite(existingBoundaryResidual) ||
				existingBoundaryResidual > commonSupportBoundaryTolerance)
			{
				TraceFilletStep("reject: source upper pcurve residual=" +
					existingBoundaryResidual.ToString("G17"));
				return null;
			}

			// The four rows are interpolated as cubic B-splines at the sample parameters. They
			// share one knot vector, so their poles can be stacked into one surface net. The
			// result must be degree 3, keep four rows, and have at least four poles per row.
			if (!global::RalveLin.GeoObject.BSpline
				.InterpolateSharedNonPeriodicBasis(
					baseRows,
					3,
					transitionBoundaryParameters,
					out var transitionRows,
					out var transitionRowKnots,
					out var transitionRowMultiplicities,
					out int transitionRowDegree) ||
				transitionRowDegree != 3 ||
				transitionRows == null ||
				transitionRows.Length != baseRows.Length ||
				transitionRows[0] == null ||
				transitionRows[0].Length < transitionRowDegree + 1)
			{
				TraceFilletStep(
					"reject: shared transition basis interpolation failed");
				return null;
			}

			// All weights are 1, so the transition surface is a polynomial B-spline surface.
			var transitionRowWeights =
				new double[transitionRows.Length][];
			for (int rowIndex = 0;
				rowIndex < transitionRows.Length;
				rowIndex++)
			{
				if (transitionRows[rowIndex] == null ||
					transitionRows[rowIndex].Length !=
						transitionRows[0].Length)
				{
					TraceFilletStep(
						"reject: transition row pole count mismatch");
					return null;
				}
				transitionRowWeights[rowIndex] =
					new double[transitionRows[rowIndex].Length];
				for (int poleIndex = 0;
					poleIndex < transitionRowWeights[rowIndex].Length;
					poleIndex++)
				{
					transitionRowWeights[rowIndex][poleIndex] = 1.0;
				}
			}
			// The support normals are taken once, at each support's cylinder hit point, and used
			// for every row. For a plane that normal is the same everywhere on it.
			var exactCommonPlaneNormal = sharedFace.Surface.GetNormal(
				sharedFace.Surface.PositionOf(sharedCylinderPoint));
			var exactOtherPlaneNormal = otherSupportFace.Surface.GetNormal(
				otherSupportFace.Surface.PositionOf(otherCylinderPoint));
			if (exactCommonPlaneNormal.IsNullVector() ||
				exactOtherPlaneNormal.IsNullVector())
			{
				TraceFilletStep("reject: transition side-plane normal failed");
				return null;
			}
			exactCommonPlaneNormal.Norm();
			exactOtherPlaneNormal.Norm();
			// In each row, the first and last pole spans are projected into the matching support's
			// tangent plane. The second pole moves so that the start derivative has no component
			// along the shared-side normal, and the second-to-last likewise for the other side.
			// Each side's cross derivative then runs parallel to its support.
			for (int rowIndex = 0;
				rowIndex < transitionRows.Length;
				rowIndex++)
			{
				var row = transitionRows[rowIndex];
				int rightSide = row.Length - 1;
				var commonDerivative =
					row[1] - row[0];
				var commonDerivativeInPlane =
					commonDerivative -
					(commonDerivative * exactCommonPlaneNormal) *
					exactCommonPlaneNormal;
				var otherDerivative =
					row[rightSide] - row[rightSide - 1];
				var otherDerivativeInPlane =
					otherDerivative -
					(otherDerivative * exactOtherPlaneNormal) *
					exactOtherPlaneNormal;
				if (commonDerivativeInPlane.IsNullVector() ||
					otherDerivativeInPlane.IsNullVector())
				{
					TraceFilletStep(
						"reject: transition endpoint derivative collapsed row=" +
						rowIndex.ToString());
					return null;
				}
				row[1] = row[0] + commonDerivativeInPlane;
				row[rightSide - 1] =
					row[rightSide] - otherDerivativeInPlane;
			}
			// The net is indexed [pole along the samples, row]. The first direction uses the
			// interpolated knots and multiplicities; the second is one cubic Bezier span on 0..1
			// with end multiplicities 4.
			var transitionPoles = new GeoPoint[
				transitionRows[0].Length,
				4];
			for (int poleIndex = 0;
				poleIndex < transitionRows[0].Length;
				poleIndex++)
			{
				for (int rowIndex = 0; rowIndex < 4; rowIndex++)
					transitionPoles[poleIndex, rowIndex] =
						transitionRows[rowIndex][poleIndex];
			}
			double[,] transitionWeights = null;
			if (transitionRowWeights[0] != null)
			{
				transitionWeights = new double[
					transitionRows[0].Length,
					4];
				for (int poleIndex = 0;
					poleIndex < transitionRows[0].Length;
					poleIndex++)
				{
					for (int rowIndex = 0; rowIndex < 4; rowIndex++)
					{
						if (transitionRowWeights[rowIndex] == null ||
							transitionRowWeights[rowIndex].Length !=
								transitionRows[0].Length)
						{
							TraceFilletStep(
								"reject: transition row weight mismatch");
							return null;
						}
						transitionWeights[poleIndex, rowIndex] =
							transitionRowWeights[rowIndex][poleIndex];
					}
				}
			}
			var transitionSurface = new NurbsSurface(
				transitionPoles,
				transitionWeights,
				transitionRowKnots,
				new[] { 0.0, 1.0 },
				transitionRowMultiplicities,
				new[] { 4, 4 },
				transitionRowDegree,
				3,
				false,
				false);
			// Boundary curves of the transition surface: v = 0 is the lower edge on the fillet
			// cylinder and v = 1 the upper edge on the existing cylinder. The first and last u
			// values are the sides on the shared and other supports.
			double transitionParameterMin = transitionRowKnots[0];
			double transitionParameterMax =
				transitionRowKnots[transitionRowKnots.Length - 1];
			var transitionLowerExactPCurve =
				transitionSurface.FixedV(
					0.0,
					transitionParameterMin,
					transitionParameterMax);
			var transitionExactPCurve =
				transitionSurface.FixedV(
					1.0,
					transitionParameterMin,
					transitionParameterMax);
			var commonTransitionExactPCurve =
				transitionSurface.FixedU(
					transitionParameterMin,
					0.0,
					1.0);
			var otherTransitionExactPCurve =
				transitionSurface.FixedU(
					transitionParameterMax,
					0.0,
					1.0);
			if (transitionLowerExactPCurve == null ||
				transitionExactPCurve == null ||
				commonTransitionExactPCurve == null ||
				otherTransitionExactPCurve == null)
			{
				TraceFilletStep("reject: transition boundary extraction failed");
				return null;
			}
			// Trace only. Samples the shared side curve at 17 points and reports its worst
			// distance from the shared face's surface.
			if (traceExistingEndpoint)
			{
				double commonSupportResidual = 0.0;
				for (int traceSample = 0; traceSample <= 16; traceSample++)
				{
					var traceParameter =
						commonTransitionExactPCurve.PointAt(
							traceSample / 16.0);
					var traceUv =
						sharedFace.Surface.PositionOf(traceParameter);
					commonSupportResidual = Math.Max(
						commonSupportResidual,
						sharedFace.Surface.PointAt(traceUv) | traceParameter);
				}
				TraceFilletStep(
					"common transition support residual=" +
					commonSupportResidual.ToString("G17") +
					" lower=" +
					commonTransitionExactPCurve.StartPoint.ToString() +
					" upper=" +
					commonTransitionExactPCurve.EndPoint.ToString());
			}
			// The upper and lower edges get parameter curves by projection onto the existing and
			// fillet cylinders. An exception from either projection rejects the round.
			ICurve2D transitionPCurveOnExisting;
			ICurve2D transitionPCurveOnFillet;
			try
			{
				transitionPCurveOnExisting =
					existingCylinderFace.Surface.GetProjectedCurve(
						transitionExactPCurve,
						commonSupportBoundaryTolerance);
				transitionPCurveOnFillet =
					filletCyl.Surface.GetProjectedCurve(
						transitionLowerExactPCurve,
						commonSupportBoundaryTolerance);
			}
			catch
			{
				TraceFilletStep("reject: exact transition pcurve projection failed");
				return null;
			}
			if (transitionPCurveOnExisting == null ||
				transitionPCurveOnFillet == null)
			{
				TraceFilletStep("reject: exact transition pcurve missing");
				return null;
			}
			// Both projected pcurves are checked at 513 parameters against their 3D curves, and
			// each must stay within the boundary tolerance.
			double fittedExistingBoundaryResidual = 0.0;
			double fittedFilletBoundaryResidual = 0.0;
			for (int residualSample = 0;
				residualSample <= 512;
				residualSample++)
			{
				double parameter = residualSample / 512.0;
				fittedExistingBoundaryResidual = Math.Max(
					fittedExistingBoundaryResidual,
					existingCylinderFace.Surface.PointAt(
						transitionPCurveOnExisting.PointAt(parameter)) | transitionExactPCurve.PointAt(parameter));
				fittedFilletBoundaryResidual = Math.Max(
					fittedFilletBoundaryResidual,
					filletCyl.Surface.PointAt(
						transitionPCurveOnFillet.PointAt(parameter)) |
						transitionLowerExactPCurve.PointAt(parameter));
			}
			if (!double.IsFinite(fittedExistingBoundaryResidual) ||
				fittedExistingBoundaryResidual >
					commonSupportBoundaryTolerance ||
				!double.IsFinite(fittedFilletBoundaryResidual) ||
				fittedFilletBoundaryResidual >
					commonSupportBoundaryTolerance)
			{
				TraceFilletStep(
					"reject: fitted transition pcurve residuals upper=" +
					fittedExistingBoundaryResidual.ToString("G17") +
					" lower=" +
					fittedFilletBoundaryResidual.ToString("G17"));
				return null;
			}

			// Straight joins run from each contact point at the planar end to the matching end of
			// the lower transition edge. The lower edge begins on the shared side because sample 0
			// came from the shared hit point.
			var sharedToFilletStart = Line.TwoPoints(
				sharedContactPoint,
				transitionLowerExactPCurve.StartPoint);
			var otherPlaneToFilletEnd = Line.TwoPoints(
				otherContactPoint,
				transitionLowerExactPCurve.EndPoint);
			// The other support's boundary against the existing cylinder is needed from the
			// cylinder corner to the other hit point. It comes from an exact intersection when
			// that works, otherwise from trimming the stored boundary edge's curve.
			ICurve otherCommonSupportRaw = null;
			try
			{
				otherCommonSupportRaw = Surfaces.Intersect(
					otherSupportFace.Surface,
					otherSupportFace.Domain,
					existingCylinderFace.Surface,
					existingCylinderFace.Domain,
					new List<GeoPoint> { fromPlaneToCylinderPoint, otherCylinderPoint });
			}
			catch (Exception exception)
			{
				TraceFilletStep("existing support intersection exception " +
					exception.GetType().Name + ": " + exception.Message);
			}
			var trimmedOtherCommonSupportBoundary = otherCommonSupportRaw == null
				? null
				: IxviToTrimCurveBetween(
					otherCommonSupportRaw,
					fromPlaneToCylinderPoint,
					otherCylinderPoint,
					precision);
			if (trimmedOtherCommonSupportBoundary == null)
			{
				trimmedOtherCommonSupportBoundary = IxviToTrimCurveBetween(
					existingCylinderBoundaryEdge.Curve3D,
					fromPlaneToCylinderPoint,
					otherCylinderPoint,
					precision);
			}
			if (trimmedOtherCommonSupportBoundary == null)
			{
				TraceFilletStep("reject: trim existing boundary failed");
				return null;
			}

			// The whole boundary between the other support and the existing cylinder is recomputed
			// exactly between the stored edge's two vertices. Unlike the partial boundary above,
			// it has no fallback, and failure rejects the round.
			ICurve completeExistingBoundaryExact = null;
			try
			{
				completeExistingBoundaryExact = Surfaces.Intersect(
					otherSupportFace.Surface,
					otherSupportFace.Domain,
					existingCylinderFace.Surface,
					existingCylinderFace.Domain,
					new List<GeoPoint>
					{
						existingCylinderBoundaryEdge.Vertex1.Position,
						existingCylinderBoundaryEdge.Vertex2.Position,
					});
			}
			catch (Exception exception)
			{
				TraceFilletStep("complete existing support intersection exception " +
					exception.GetType().Name + ": " + exception.Message);
			}
			var completeExistingBoundaryCommonSupport =
				completeExistingBoundaryExact == null
					? null
					: IxviToTrimCurveBetween(
						completeExistingBoundaryExact,
						existingCylinderBoundaryEdge.Vertex1.Position,
						existingCylinderBoundaryEdge.Vertex2.Position,
						precision);
			if (completeExistingBoundaryCommonSupport == null)
			{
				TraceFilletStep("reject: exact complete existing boundary failed");
				return null;
			}
			// Trace compares the stored and recomputed boundaries in both orientations.
			TraceFilletStep("complete existing boundary stored=" +
				existingCylinderBoundaryEdge.Curve3D.StartPoint + " -> " +
				existingCylinderBoundaryEdge.Curve3D.EndPoint +
				" exact=" + completeExistingBoundaryCommonSupport.StartPoint + " -> " +
				completeExistingBoundaryCommonSupport.EndPoint + " same=" +
				Math.Max(existingCylinderBoundaryEdge.Curve3D.StartPoint | completeExistingBoundaryCommonSupport.StartPoint,
					existingCylinderBoundaryEdge.Curve3D.EndPoint | completeExistingBoundaryCommonSupport.EndPoint).ToString("G17") +
				" reverse=" +
				Math.Max(existingCylinderBoundaryEdge.Curve3D.StartPoint | completeExistingBoundaryCommonSupport.EndPoint,
					existingCylinderBoundaryEdge.Curve3D.EndPoint | completeExistingBoundaryCommonSupport.StartPoint).ToString("G17"));

			// The healing tolerance is 1 percent of the radius, capped at 0.01 and floored at
			// Precision.eps * 1000. Radius 0.5 gives 0.005, and radius 2 gives 0.01.
			double effectiveBoundaryHealingTolerance =
				Math.Max(
					Precision.eps * 1000.0,
					Math.Min(
						radius * 0.01,
						0.01));
			var healingMapping =
				new Dictionary<Face, SimpleShape>();
			// Both faces along the old boundary get new areas built against the exact complete
			// boundary. The existing-cylinder area then gets a new corner bounded by the corner
			// point, both hit points and the upper transition edge. These areas go into
			// healingMapping and replace the faces' own areas below.
			if (!IxviToTryHealFaceBoundaryAreaForOperation(
				existingCylinderFace,
				existingCylinderBoundaryEdge,
				completeExistingBoundaryCommonSupport,
				effectiveBoundaryHealingTolerance,
				out var healedExistingFaceArea,
				out var existingBoundHealFailure))
			{
				TraceFilletStep("reject: heal existing-cylinder source area " +
					existingBoundHealFailure);
				return null;
			}
			if (!IxviToTryHealFaceBoundaryAreaForOperation(
				otherSupportFace,
				existingCylinderBoundaryEdge,
				completeExistingBoundaryCommonSupport,
				effectiveBoundaryHealingTolerance,
				out var healedOtherFaceAreaForAnalysis,
				out var otherBoundHealFailure))
			{
				TraceFilletStep("reject: heal other-support source area " +
					otherBoundHealFailure);
				return null;
			}
			if (!IxviToTryReplaceFaceCornerAreaForOperation(
				existingCylinderFace,
				healedExistingFaceArea,
				sharedBoundaryEdge,
				existingCylinderBoundaryEdge,
				fromPlaneToCylinderPoint,
				sharedCylinderPoint,
				otherCylinderPoint,
				transitionExactPCurve,
				effectiveBoundaryHealingTolerance,
				out var analysisExistingFaceArea,
				out var cornerReplacementFailure))
			{
				TraceFilletStep("reject: rebuild existing-cylinder tangent corner " +
					cornerReplacementFailure);
				return null;
			}
			healingMapping[existingCylinderFace] = analysisExistingFaceArea;
			healingMapping[otherSupportFace] = healedOtherFaceAreaForAnalysis;
			TraceFilletStep(
				"healed complete existing boundary tolerance=" +
				effectiveBoundaryHealingTolerance.ToString("G17") +
				" exact=" +
				completeExistingBoundaryCommonSupport.StartPoint +
				" -> " +
				completeExistingBoundaryCommonSupport.EndPoint);

			TraceFilletStep("existing boundary source=" + existingCylinderBoundaryEdge.Curve3D.GetType().Name +
				" trim=" + trimmedOtherCommonSupportBoundary.GetType().Name +
				" start=" + trimmedOtherCommonSupportBoundary.StartPoint +
				" end=" + trimmedOtherCommonSupportBoundary.EndPoint +
				" target-start=" + (trimmedOtherCommonSupportBoundary.StartPoint | fromPlaneToCylinderPoint).ToString("G17") +
				" target-end=" + (trimmedOtherCommonSupportBoundary.EndPoint | otherCylinderPoint).ToString("G17") +
				" reverse-start=" + (trimmedOtherCommonSupportBoundary.StartPoint | otherCylinderPoint).ToString("G17") +
				" reverse-end=" + (trimmedOtherCommonSupportBoundary.EndPoint | fromPlaneToCylinderPoint).ToString("G17"));

			// Cut outlines: commonSupportLine is the rounded edge itself. The shared face's loop
			// runs along the edge, from the end to the shared contact, on to the lower edge, up
			// the shared transition side, and from the hit point back to the corner. The other
			// face follows the same pattern, closing through the trimmed existing boundary.
			var commonSupportLine = Line.TwoPoints(fromPlaneToCylinderPoint, otherEndpoint);
			var endToSharedContact = Line.TwoPoints(otherEndpoint, sharedContactPoint);
			var endToOtherContact = Line.TwoPoints(otherEndpoint, otherContactPoint);
			var cornerToSharedCylinder = Line.TwoPoints(fromPlaneToCylinderPoint, sharedCylinderPoint);
			// Trace reports the gaps in the existing cylinder's new corner loop.
			TraceFilletStep("existing-cylinder wire gaps corner-common=" +
				(cornerToSharedCylinder.EndPoint | transitionExactPCurve.StartPoint).ToString("G17") +
				" common-other=" +
				(transitionExactPCurve.EndPoint | trimmedOtherCommonSupportBoundary.EndPoint).ToString("G17") +
				" other-corner=" +
				(trimmedOtherCommonSupportBoundary.StartPoint | cornerToSharedCylinder.StartPoint).ToString("G17"));

			var sharedFaceCutShape = MakeProjectedCutShape(
				sharedFace,
				new ICurve[]
				{
					commonSupportLine,
					endToSharedContact,
					sharedToFilletStart,
					commonTransitionExactPCurve,
					cornerToSharedCylinder
				});
			var otherFaceCutShape = MakeProjectedCutShape(
				otherSupportFace,
				new ICurve[]
				{
					commonSupportLine,
					endToOtherContact,
					otherPlaneToFilletEnd,
					otherTransitionExactPCurve,
					trimmedOtherCommonSupportBoundary
				});

			// The planar end loses the region between the edge end, the two contacts and the arc.
			// The fillet face is bounded by the two straight joins, the lower transition edge and
			// the arc. The transition face keeps its whole parameter rectangle.
			var endFaceCutShape = MakeProjectedCutShape(
				planarEndFace,
				new ICurve[]
				{
					endToSharedContact,
					filletArc,
					endToOtherContact
				});
			var filletFaceCutShape = MakeProjectedCutShape(
				filletCyl,
				new ICurve[]
				{
					sharedToFilletStart,
					transitionLowerExactPCurve,
					otherPlaneToFilletEnd,
					filletArc
				});
			var transitionFaceArea = new SimpleShape(
				Border.MakeRectangle(
					transitionParameterMin,
					transitionParameterMax,
					0.0,
					1.0));
			// A null outline for any face rejects the round.
			if (sharedFaceCutShape == null || otherFaceCutShape == null || endFaceCutShape == null || filletFaceCutShape == null || transitionFaceArea == null)
			{
				TraceFilletStep("reject: cut projection failed common=" +
					(sharedFaceCutShape != null) + " other=" +
					(otherFaceCutShape != null) + " end=" +
					(endFaceCutShape != null) + " cylinder=" +
					(analysisExistingFaceArea != null) +
					" fillet=" + (filletFaceCutShape != null));
				return null;
			}

			// Cut outlines are registered per original face. The existing cylinder gets none here
			// because its new area comes from healingMapping. The other support face has both a
			// healed area and a cut.
			var cutPoints = new Dictionary<Face, List<SimpleShape>>();
			AddCutShape(cutPoints, sharedFace, sharedFaceCutShape);
			AddCutShape(cutPoints, otherSupportFace, otherFaceCutShape);
			AddCutShape(cutPoints, planarEndFace, endFaceCutShape);

			var cloneEdgeMapping = new Dictionary<Edge, Edge>();
			var cloneVertexMapping = new Dictionary<Vertex, Vertex>();
			var cloneFaceMapping = new Dictionary<Face, Face>();
			// All face changes go to a clone of the shell. The three mappings translate original
			// edges, vertices and faces to their copies.
			var outputShell = toRound.Clone(cloneEdgeMapping, cloneVertexMapping, cloneFaceMapping);
			if (outputShell == null)
			{
				TraceFilletStep("reject: shared-topology shell clone failed");
				return null;
			}
			var outputFaces = new List<Face>(outputShell.Faces);
			var newCommonFaces = new List<Face>();
			var newOtherFaces = new List<Face>();
			var newEndFaces = new List<Face>();
			var newExistingCylinderFaces = new List<Face>();
			var deliberatelyRebuiltEdges = new HashSet<Edge>();
			// Clones of the rounded edge and of the two boundary edges at the cylinder corner are
			// handed to the boundary remap as edges that are meant to change.
			var deliberatelyRebuiltSourceEdges = new[]
			{
				edge,
				sharedBoundaryEdge,
				existingCylinderBoundaryEdge
			};
			for (int sourceRebuildIndex = 0;
				sourceRebuildIndex < deliberatelyRebuiltSourceEdges.Length;
				sourceRebuildIndex++)
			{
				if (deliberatelyRebuiltSourceEdges[sourceRebuildIndex] != null &&
					cloneEdgeMapping.TryGetValue(
						deliberatelyRebuiltSourceEdges[sourceRebuildIndex],
						out var clonedRebuiltEdge) &&
					clonedRebuiltEdge != null)
				{
					deliberatelyRebuiltEdges.Add(clonedRebuiltEdge);
				}
			}

			// Trace only. The other side curve is projected onto the other support with zero
			// tolerance, so the difference results below can be compared against it.
			bool exactLineExtrusionTraceEnabled = string.Equals(
				Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_EXISTING_ENDPOINT"),
				"1",
				StringComparison.OrdinalIgnoreCase);
			ICurve2D otherTransitionTrace = null;
			if (exactLineExtrusionTraceEnabled)
			{
				try
				{
					otherTransitionTrace =
						otherSupportFace.Surface.GetProjectedCurve(
							otherTransitionExactPCurve,
							0.0);
				}
				catch
				{
					otherTransitionTrace = null;
				}
			}
			// Each original face with a cut or a healed area is rebuilt from its clone; all other
			// cloned faces stay in outputFaces as they are.
			foreach (var originalTopologyFace in toRound.Faces)
			{
				if (originalTopologyFace == null)
					continue;
				bool hasCut = cutPoints.TryGetValue(
					originalTopologyFace,
					out var originalTopologyCutShapes);
				bool hasHealedAreaCut = healingMapping.TryGetValue(
					originalTopologyFace,
					out var originalTopologyHealedArea);
				if (!hasCut && !hasHealedAreaCut)
					continue;
				if (!cloneFaceMapping.TryGetValue(
						originalTopologyFace,
						out var outputTopologyFace) ||
					outputTopologyFace == null)
				{
					TraceFilletStep("reject: affected face missing from topology clone");
					return null;
				}

				// The starting area is the healed area when one exists, otherwise the clone's own
				// area. The cut outlines are then subtracted one after another, and a null
				// difference rejects the round.
				var originalTopologyShape =
					(hasHealedAreaCut
						? originalTopologyHealedArea
						: outputTopologyFace.Area).Clone();
				CompoundShape replacementArea = new CompoundShape(
					new[] { originalTopologyShape });
				for (int cutIndex = 0;
					hasCut && cutIndex < originalTopologyCutShapes.Count;
					cutIndex++)
				{
					replacementArea = CompoundShape.Difference(
						replacementArea,
						new CompoundShape(
							new[] { originalTopologyCutShapes[cutIndex] }),
						precision);
					if (replacementArea == null)
						return null;
					// Trace only, for the other support face. Finds the area segment whose
					// endpoints best match the projected side curve in either direction and writes
					// it to standard error.
					if (exactLineExtrusionTraceEnabled &&
						originalTopologyFace == otherSupportFace &&
						otherTransitionTrace != null)
					{
						double bestRawLowerAxisError = double.MaxValue;
						ICurve2D bestRawLowerAxisCurve = null;
						bool bestRawLowerAxisReversed = false;
						int rawLowerAxisCandidates = 0;
						for (int shapeIndex = 0;
							shapeIndex < replacementArea.SimpleShapes.Length;
							shapeIndex++)
						{
							foreach (ICurve2D segment in
								replacementArea.SimpleShapes[shapeIndex].Segments)
							{
								if (segment == null)
									continue;
								rawLowerAxisCandidates++;
								double normalAxisError =
									(segment.StartPoint | otherTransitionTrace.StartPoint) +
									(segment.EndPoint | otherTransitionTrace.EndPoint);
								double reversedAxisError =
									(segment.StartPoint | otherTransitionTrace.EndPoint) +
									(segment.EndPoint | otherTransitionTrace.StartPoint);
								double axisError =
									Math.Min(normalAxisError, reversedAxisError);
								if (!(axisError >= bestRawLowerAxisError))
								{
									bestRawLowerAxisError = axisError;
									bestRawLowerAxisCurve = segment;
									bestRawLowerAxisReversed =
										reversedAxisError < normalAxisError;
								}
							}
						}
						Console.Error.WriteLine(
							"[BoundaryRawAfterDifference] cut=" + cutIndex +
							" count=" + rawLowerAxisCandidates +
							" score=" + bestRawLowerAxisError.ToString("G17") +
							" reverse=" + bestRawLowerAxisReversed +
							" curve=" + (bestRawLowerAxisCurve?.GetType().Name ?? "null") +
							" " + (bestRawLowerAxisCurve != null ? bestRawLowerAxisCurve.StartPoint.ToString() : "null") +
							" -> " +
							(bestRawLowerAxisCurve != null ? bestRawLowerAxisCurve.EndPoint.ToString() : "null"));
					}
				}

				// A face whose area is cut away completely is dropped from the output.
				if (replacementArea.Empty)
				{
					outputFaces.Remove(outputTopologyFace);
					continue;
				}

				// A difference can split the area into several pieces. Each piece becomes its own
				// face on a clone of the surface with the original attributes, and pieces that
				// fail to build are skipped. The pieces are also listed by the role of their
				// source face for the boundary work below.
				var compoundReplacementFaces = new List<Face>();
				for (int shapeIndex = 0;
					shapeIndex < replacementArea.SimpleShapes.Length;
					shapeIndex++)
				{
					var result = Face.MakeFace(
						outputTopologyFace.Surface.Clone(),
						replacementArea.SimpleShapes[shapeIndex]);
					if (result == null)
						continue;
					result.CopyAttributes(outputTopologyFace);
					compoundReplacementFaces.Add(result);
					if (originalTopologyFace == sharedFace)
						newCommonFaces.Add(result);
					if (originalTopologyFace == otherSupportFace)
						newOtherFaces.Add(result);
					if (originalTopologyFace == planarEndFace)
						newEndFaces.Add(result);
					if (originalTopologyFace == existingCylinderFace)
						newExistingCylinderFaces.Add(result);
				}
				// Having no surviving piece counts as a failed rebuild, unlike an area that was
				// cut away entirely.
				if (compoundReplacementFaces.Count == 0)
				{
					TraceFilletStep("reject: affected face rebuild produced no face");
					return null;
				}
				// The match tolerance here is five times precision, capped at 1e-4 and floored at
				// ten times Precision.eps; precision 2e-5 gives 1e-4.
				double unchangedBoundaryMatchTolerance =
					Math.Max(
						Precision.eps * 10.0,
						Math.Min(
							Math.Abs(precision) * 5.0,
							0.0001));
				if (!TryRemapUnchangedBoundaryTopology(
					outputTopologyFace,
					compoundReplacementFaces,
					unchangedBoundaryMatchTolerance,
					deliberatelyRebuiltEdges))
				{
					TraceFilletStep("reject: unchanged boundary topology remap failed");
					return null;
				}

				// The clone's face is replaced by its pieces in the output list.
				outputFaces.Remove(outputTopologyFace);
				outputFaces.AddRange(compoundReplacementFaces);
			}

			// The new fillet and transition faces take their attributes from the edge's primary
			// face.
			Face filletFace = Face.MakeFace(
				filletCyl.Surface.Clone(),
				filletFaceCutShape);
			if (filletFace == null)
				return null;
			filletFace.CopyAttributes(edge.PrimaryFace);
			outputFaces.Add(filletFace);

			Face transitionFace = Face.MakeFace(
				transitionSurface.Clone(),
				transitionFaceArea);
			if (transitionFace == null)
				return null;
			transitionFace.CopyAttributes(edge.PrimaryFace);
			outputFaces.Add(transitionFace);

			// Same formula as the boundary tolerance above, so precision 2e-5 gives 4e-5.
			double boundaryMatchTolerance = Math.Max(
				Precision.eps * 10.0,
				Math.Min(
					Math.Abs(precision) * 2.0,
					0.0001));

			// Each exact boundary curve is installed on both faces that meet there. For the upper
			// edge, that means the rebuilt existing-cylinder pieces with the projected pcurve and
			// the transition face with its straight parameter line at v = 1.
			if (!IxviToSetBoundaryCurve(
				newExistingCylinderFaces,
				transitionExactPCurve,
				existingCylinderFace.Surface,
				transitionPCurveOnExisting,
				boundaryMatchTolerance,
				out var cylinderBoundaryEdge,
				out var cylinderBoundaryFace,
				out var cylinderBoundaryDistance,
				out var cylinderBoundaryFailure))
			{
				TraceFilletStep("reject: exact existing-cylinder boundary " + cylinderBoundaryFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { transitionFace },
				transitionExactPCurve,
				transitionSurface,
				new Line2D(
					new GeoPoint2D(transitionParameterMin, 1.0),
					new GeoPoint2D(transitionParameterMax, 1.0)),
				boundaryMatchTolerance,
				out var transitionUpperEdge,
				out var transitionUpperFace,
				out var transitionUpperDistance,
				out var transitionUpperFailure))
			{
				TraceFilletStep("reject: exact transition upper boundary " + transitionUpperFailure);
				return null;
			}
			// Adjacent faces of a consistently oriented shell run a shared edge in opposite
			// directions. If the existing cylinder and the transition face both traverse the upper
			// edge forward, the transition face is flipped and its upper boundary is installed
			// again.
			if (IxviToTryResolvePCurveForward(
					cylinderBoundaryFace,
					cylinderBoundaryEdge.Curve2D(cylinderBoundaryFace),
					transitionExactPCurve,
					out var cylinderBoundaryForward,
					out var cylinderBoundaryResidual) &&
				IxviToTryResolvePCurveForward(
					transitionUpperFace,
					transitionUpperEdge.Curve2D(transitionUpperFace),
					transitionExactPCurve,
					out var transitionUpperForward,
					out var transitionUpperResidual) &&
				cylinderBoundaryForward == transitionUpperForward)
			{
				TraceFilletStep("reorient transition face before upper share existingForward=" +
					cylinderBoundaryForward +
					" transitionForward=" +
					transitionUpperForward);
				transitionFace.ReverseOrientation();
				if (!IxviToSetBoundaryCurve(
					new[] { transitionFace },
					transitionExactPCurve,
					transitionSurface,
					new Line2D(
						new GeoPoint2D(transitionParameterMin, 1.0),
						new GeoPoint2D(transitionParameterMax, 1.0)),
					boundaryMatchTolerance,
					out transitionUpperEdge,
					out transitionUpperFace,
					out transitionUpperDistance,
					out transitionUpperFailure))
				{
					TraceFilletStep("reject: exact transition upper boundary after reorientation " +
						transitionUpperFailure);
					return null;
				}
			}

			// The lower edge goes on the fillet face with the projected pcurve and on the
			// transition face along v = 0.
			if (!IxviToSetBoundaryCurve(
				new[] { filletFace },
				transitionLowerExactPCurve,
				filletCyl.Surface,
				transitionPCurveOnFillet,
				boundaryMatchTolerance,
				out var filletLowerEdge,
				out var filletLowerFace,
				out var filletLowerDistance,
				out var filletLowerFailure))
			{
				TraceFilletStep("reject: exact fillet lower boundary " + filletLowerFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { transitionFace },
				transitionLowerExactPCurve,
				transitionSurface,
				new Line2D(
					new GeoPoint2D(transitionParameterMin, 0.0),
					new GeoPoint2D(transitionParameterMax, 0.0)),
				boundaryMatchTolerance,
				out var transitionLowerEdge,
				out var transitionLowerFace,
				out var transitionLowerDistance,
				out var transitionLowerFailure))
			{
				TraceFilletStep("reject: exact transition lower boundary " + transitionLowerFailure);
				return null;
			}
			// The side edges go on the rebuilt support pieces without a pcurve, and on the
			// transition face along u = min and u = max.
			if (!IxviToSetBoundaryCurve(
				newCommonFaces,
				commonTransitionExactPCurve,
				sharedFace.Surface,
				null,
				boundaryMatchTolerance,
				out var commonPlaneTransitionEdge,
				out var commonPlaneTransitionFace,
				out var commonPlaneTransitionDistance,
				out var commonPlaneTransitionFailure))
			{
				TraceFilletStep("reject: exact common-plane transition boundary " + commonPlaneTransitionFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { transitionFace },
				commonTransitionExactPCurve,
				transitionSurface,
				new Line2D(
					new GeoPoint2D(transitionParameterMin, 0.0),
					new GeoPoint2D(transitionParameterMin, 1.0)),
				boundaryMatchTolerance,
				out var transitionCommonEdge,
				out var transitionCommonFace,
				out var transitionCommonDistance,
				out var transitionCommonFailure))
			{
				TraceFilletStep("reject: exact transition common boundary " + transitionCommonFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				newOtherFaces,
				otherTransitionExactPCurve,
				otherSupportFace.Surface,
				null,
				boundaryMatchTolerance,
				out var otherPlaneTransitionEdge,
				out var otherPlaneTransitionFace,
				out var otherPlaneTransitionDistance,
				out var otherPlaneTransitionFailure))
			{
				TraceFilletStep("reject: exact other-plane transition boundary " + otherPlaneTransitionFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { transitionFace },
				otherTransitionExactPCurve,
				transitionSurface,
				new Line2D(
					new GeoPoint2D(transitionParameterMax, 0.0),
					new GeoPoint2D(transitionParameterMax, 1.0)),
				boundaryMatchTolerance,
				out var transitionOtherEdge,
				out var transitionOtherFace,
				out var transitionOtherDistance,
				out var transitionOtherFailure))
			{
				TraceFilletStep("reject: exact transition other boundary " + transitionOtherFailure);
				return null;
			}

			// The upper edge is shared now, before the fillet face may be flipped.
			if (!IxviToSharePreparedExactBoundary(
				cylinderBoundaryFace,
				cylinderBoundaryEdge,
				transitionUpperFace,
				transitionUpperEdge,
				transitionExactPCurve,
				boundaryMatchTolerance,
				out _,
				out var sharedUpperBoundaryFailure))
			{
				TraceFilletStep("reject: share exact upper boundary " + sharedUpperBoundaryFailure);
				return null;
			}

			// The lower edge gets the same orientation test, except that both pcurves must also
			// fit within the boundary tolerance. The fillet face's remaining boundaries are
			// installed after this point, so they come from the face in its final orientation.
			if (IxviToTryResolvePCurveForward(
					filletLowerFace,
					filletLowerEdge.Curve2D(filletLowerFace),
					transitionLowerExactPCurve,
					out var filletLowerForward,
					out var filletLowerResidual) &&
				IxviToTryResolvePCurveForward(
					transitionLowerFace,
					transitionLowerEdge.Curve2D(transitionLowerFace),
					transitionLowerExactPCurve,
					out var transitionLowerForward,
					out var transitionLowerResidual) &&
				filletLowerResidual <= boundaryMatchTolerance &&
				transitionLowerResidual <= boundaryMatchTolerance &&
				filletLowerForward == transitionLowerForward)
			{
				TraceFilletStep("reorient fillet face before lower share filletForward=" +
					filletLowerForward +
					" transitionForward=" +
					transitionLowerForward);
				filletFace.ReverseOrientation();
				if (!IxviToSetBoundaryCurve(
					new[] { filletFace },
					transitionLowerExactPCurve,
					filletFace.Surface,
					null,
					boundaryMatchTolerance,
					out filletLowerEdge,
					out filletLowerFace,
					out filletLowerDistance,
					out filletLowerFailure))
				{
					TraceFilletStep("reject: exact fillet lower boundary after reorientation " +
						filletLowerFailure);
					return null;
				}
			}

			// The straight joins and the arc are installed first on the trimmed support and end
			// pieces, then on the fillet face, and each pair is shared below.
			if (!IxviToSetBoundaryCurve(
				newCommonFaces,
				sharedToFilletStart,
				sharedFace.Surface,
				null,
				boundaryMatchTolerance,
				out var commonPlaneFilletEdge,
				out var commonPlaneFilletFace,
				out var commonPlaneFilletDistance,
				out var commonPlaneFilletFailure))
			{
				TraceFilletStep("reject: exact common-plane fillet boundary " + commonPlaneFilletFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				newOtherFaces,
				otherPlaneToFilletEnd,
				otherSupportFace.Surface,
				null,
				boundaryMatchTolerance,
				out var otherPlaneFilletEdge,
				out var otherPlaneFilletFace,
				out var otherPlaneFilletDistance,
				out var otherPlaneFilletFailure))
			{
				TraceFilletStep("reject: exact other-plane fillet boundary " + otherPlaneFilletFailure);
				return null;
			}
			// When no single edge of the planar end pieces matches the arc,
			// IxviToSetBoundaryCurveByReplacingChain is tried instead.
			bool planarEndBoundarySet = IxviToSetBoundaryCurve(
				newEndFaces,
				filletArc,
				planarEndFace.Surface,
				null,
				boundaryMatchTolerance,
				out var planarEndFilletEdge,
				out var planarEndFilletFace,
				out var planarEndFilletDistance,
				out var planarEndFilletFailure);
			if (!planarEndBoundarySet)
			{
				planarEndBoundarySet = IxviToSetBoundaryCurveByReplacingChain(
					newEndFaces,
					filletArc,
					boundaryMatchTolerance,
					2,
					4,
					out planarEndFilletEdge,
					out planarEndFilletFace,
					out planarEndFilletDistance,
					out planarEndFilletFailure);
			}
			if (!planarEndBoundarySet)
			{
				TraceFilletStep("reject: exact planar-end fillet boundary " + planarEndFilletFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { filletFace },
				sharedToFilletStart,
				filletFace.Surface,
				null,
				boundaryMatchTolerance,
				out var newFilletCommonEdge,
				out var newFilletCommonFace,
				out var newFilletCommonDistance,
				out var newFilletCommonFailure))
			{
				TraceFilletStep("reject: exact new-fillet common support boundary " + newFilletCommonFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { filletFace },
				otherPlaneToFilletEnd,
				filletFace.Surface,
				null,
				boundaryMatchTolerance,
				out var newFilletOtherEdge,
				out var newFilletOtherFace,
				out var newFilletOtherDistance,
				out var newFilletOtherFailure))
			{
				TraceFilletStep("reject: exact new-fillet other support boundary " + newFilletOtherFailure);
				return null;
			}
			if (!IxviToSetBoundaryCurve(
				new[] { filletFace },
				filletArc,
				filletFace.Surface,
				null,
				boundaryMatchTolerance,
				out var newFilletPlanarEndEdge,
				out var newFilletPlanarEndFace,
				out var newFilletPlanarEndDistance,
				out var newFilletPlanarEndFailure))
			{
				TraceFilletStep("reject: exact new-fillet planar-end boundary " + newFilletPlanarEndFailure);
				return null;
			}

			// Each share pairs a prepared edge on one face with its counterpart on the other face;
			// any failure rejects the round.
			if (!IxviToSharePreparedExactBoundary(
				commonPlaneFilletFace,
				commonPlaneFilletEdge,
				newFilletCommonFace,
				newFilletCommonEdge,
				sharedToFilletStart,
				boundaryMatchTolerance,
				out _,
				out var sharedCommonFilletFailure))
			{
				TraceFilletStep("reject: share exact common-plane fillet boundary " + sharedCommonFilletFailure);
				return null;
			}
			if (!IxviToSharePreparedExactBoundary(
				otherPlaneFilletFace,
				otherPlaneFilletEdge,
				newFilletOtherFace,
				newFilletOtherEdge,
				otherPlaneToFilletEnd,
				boundaryMatchTolerance,
				out _,
				out var sharedOtherFilletFailure))
			{
				TraceFilletStep("reject: share exact other-plane fillet boundary " + sharedOtherFilletFailure);
				return null;
			}
			if (!IxviToSharePreparedExactBoundary(
				planarEndFilletFace,
				planarEndFilletEdge,
				newFilletPlanarEndFace,
				newFilletPlanarEndEdge,
				filletArc,
				boundaryMatchTolerance,
				out _,
				out var sharedPlanarEndFilletFailure))
			{
				TraceFilletStep("reject: share exact planar-end fillet boundary " + sharedPlanarEndFilletFailure);
				return null;
			}
			if (!IxviToSharePreparedExactBoundary(
				filletLowerFace,
				filletLowerEdge,
				transitionLowerFace,
				transitionLowerEdge,
				transitionLowerExactPCurve,
				boundaryMatchTolerance,
				out _,
				out var sharedLowerBoundaryFailure))
			{
				TraceFilletStep("reject: share exact lower boundary " + sharedLowerBoundaryFailure);
				return null;
			}
			if (!IxviToSharePreparedExactBoundary(
				commonPlaneTransitionFace,
				commonPlaneTransitionEdge,
				transitionCommonFace,
				transitionCommonEdge,
				commonTransitionExactPCurve,
				boundaryMatchTolerance,
				out _,
				out var sharedCommonBoundaryFailure))
			{
				TraceFilletStep("reject: share exact common boundary " + sharedCommonBoundaryFailure);
				return null;
			}
			if (!IxviToSharePreparedExactBoundary(
				otherPlaneTransitionFace,
				otherPlaneTransitionEdge,
				transitionOtherFace,
				transitionOtherEdge,
				otherTransitionExactPCurve,
				boundaryMatchTolerance,
				out _,
				out var sharedOtherBoundaryFailure))
			{
				TraceFilletStep("reject: share exact other boundary " + sharedOtherBoundaryFailure);
				return null;
			}

			TraceFilletStep("exact transition boundaries prepared tolerance=" +
				boundaryMatchTolerance.ToString("G17") +
				" upper=" + cylinderBoundaryDistance.ToString("G17") + "," + transitionUpperDistance.ToString("G17") +
				" lower=" + filletLowerDistance.ToString("G17") + "," + transitionLowerDistance.ToString("G17") +
				" sides=" + commonPlaneTransitionDistance.ToString("G17") + "," + transitionCommonDistance.ToString("G17") + "," +
				otherPlaneTransitionDistance.ToString("G17") + "," + transitionOtherDistance.ToString("G17") +
				" support=" + commonPlaneFilletDistance.ToString("G17") + "," + newFilletCommonDistance.ToString("G17") + "," +
				otherPlaneFilletDistance.ToString("G17") + "," + newFilletOtherDistance.ToString("G17") + "," +
				planarEndFilletDistance.ToString("G17") + "," + newFilletPlanarEndDistance.ToString("G17"));

			// The output faces become a shell, and open edges are closed in up to three passes,
			// each run only while open edges remain. The passes are the shell's own connector,
			// best pairs at the boundary tolerance, and then pairs at the largest of that
			// tolerance, precision and 1000 Precision.eps.
			var localShell = Shell.MakeShell(outputFaces.ToArray(), false);
			if (localShell != null && localShell.OpenEdges.Length != 0)
			{
				TraceFilletStep("local shell initial open=" + localShell.OpenEdges.Length);
				localShell.TryConnectOpenEdges();
			}
			if (localShell != null && localShell.OpenEdges.Length != 0)
			{
				TryConnectBestOpenEdgePairsWithTolerance(
					localShell,
					boundaryMatchTolerance,
					boundaryMatchTolerance,
					"[RoundEdges existing-endpoint local exact]",
					false);
				TraceFilletStep("local shell geometric-connect open=" + localShell.OpenEdges.Length);
			}
			if (localShell != null && localShell.OpenEdges.Length != 0)
			{
				double connectTolerance = Math.Max(
					boundaryMatchTolerance,
					Math.Max(Math.Abs(precision), Precision.eps * 1000.0));
				TryConnectOpenEdgePairsWithTolerance(localShell, connectTolerance, true, null, false, true, false);
				TraceFilletStep("local shell tolerance-connect open=" + localShell.OpenEdges.Length +
					" tolerance=" + connectTolerance.ToString("G17"));
			}

			// The single candidate still goes through SelectLocalResultShell, which can decline it
			// and so make the method return null.
			var resultShell = SelectLocalResultShell(
				localShell == null ? Array.Empty<Shell>() : new[] { localShell },
				"local-topology",
				out var resultScore);
			if (resultShell != null)
				return resultShell;
			return null;

			// The planar end face caps the edge end without the cylinder: a plane at that vertex,
			// other than the two edge faces and the existing cylinder, whose normal lies within
			// about 25.8 degrees of the edge.
			bool TryGetPlanarEndFace(int endIndex, Face excludedFace, out Face endFace)
			{
				endFace = null;
				// corners[endIndex] matches this vertex because corners were built from Vertex1
				// and Vertex2 in that order. The first qualifying face in the vertex's face order
				// is taken.
				Vertex endVertex = endIndex == 0 ? edge.Vertex1 : edge.Vertex2;
				foreach (Face candidate in endVertex.Faces)
				{
					if (candidate == edge.PrimaryFace || candidate == edge.SecondaryFace || candidate == excludedFace ||
						!(candidate.Surface is PlaneSurface))
						continue;
					GeoVector normal = candidate.Surface.GetNormal(candidate.Surface.PositionOf(corners[endIndex]));
					if (normal.IsNullVector() || Math.Abs(normal.Normalized * selectedDirection) < 0.9)
						continue;
					endFace = candidate;
					return true;
				}
				return false;
			}

			// The support face's boundary line runs from the contact point along the edge toward
			// the cylinder; it lies on the plane (or on the extrusion, whose rulings are parallel to
			// the edge). Its nearest hit on the existing cylinder ahead of the contact point is the
			// end of the transition on that support.
			bool TryApproximateSurfaceSupportedCurveWithProjectedBoundary(GeoPoint contactPoint, Face supportFace, string label,
				out GeoPoint cylinderPoint, bool trace)
			{
				cylinderPoint = GeoPoint.Invalid;
				double bestDistance = double.MaxValue;
				foreach (GeoPoint2D hitUv in existingCylinderFace.Surface.GetLineIntersection(contactPoint, fromPlaneToCylinderDirection))
				{
					GeoPoint hit = existingCylinderFace.Surface.PointAt(hitUv);
					double along = (hit - contactPoint) * fromPlaneToCylinderDirection;
					// along is the signed distance ahead of the contact point. A hit is skipped if
					// it lies within precision of the contact or behind it, beyond the extruded
					// length edgeLength + candidateExtension, or no nearer than the best so far.
					// The nearest hit ahead wins.
					if (along <= precision || along > edgeLength + candidateExtension || along >= bestDistance)
						continue;
					bestDistance = along;
					cylinderPoint = hit;
				}
				if (trace)
					TraceFilletStep(label + " cylinder point=" + (bestDistance == double.MaxValue ? "none" : cylinderPoint.ToString()) +
						" support=" + supportFace.Surface.GetType().Name);
				// Success needs at least one accepted hit; otherwise cylinderPoint stays
				// GeoPoint.Invalid.
				return bestDistance != double.MaxValue;
			}
		}
	}
}
