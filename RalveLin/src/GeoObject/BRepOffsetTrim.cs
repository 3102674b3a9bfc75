/*
 * Validates, repairs and rebuilds shell and edge geometry for offset building. A shell candidate
 * passes only after face-loop validation and a face-local wire rebuild both succeed. Between
 * attempts it is repaired in place: stored pcurves are stabilized, pcurves are repaired from 3d
 * curves, and vertex uv caches are synchronized. A stored pcurve pair on two faces becomes one
 * shared 3d curve by trying a plane-plane line, then an analytic curve, then an interpolated
 * dual-surface curve. Several entry points build a shared edge between two faces from surface
 * intersections, section-edge candidates or averaged seed points, and keep the lowest-scoring
 * candidate. Most geometric tests sample curves at fixed parameters from 0 to 1 and treat
 * exceptions as failures.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using RalveLin.Curve2D;
using MathNet.Numerics;
using MathNet.Numerics.LinearAlgebra.Double;

namespace RalveLin.GeoObject {
    /// <summary>
    /// Non-public implementation details for <see cref="BRepOffsetBuilder"/>.
    /// </summary>
    internal static class BRepOffsetTrim {
        /// <summary>
        /// Returns the largest of a fixed floor, the caller's minimum and 1e-8 of the shell's
        /// extent size. For example, an extent of size 1000 gives at least 1e-5. A null shell, an
        /// empty extent or an exception from GetExtent leaves only the floor and the minimum.
        /// </summary>
        internal static double CandidatePrecision(Shell shell, double minimumPrecision) {
            double precision = Math.Max(Precision.eps * 100, minimumPrecision);
            if (shell == null) return precision;
            try {
                BoundingCube extent = shell.GetExtent(0.0);
                // An empty extent keeps the value unchanged, so the precision does not collapse
                // toward zero for shells without geometry.
                if (!extent.IsEmpty) precision = Math.Max(precision, extent.Size * 1e-8);
            } catch { }
            return precision;
        }

        /// <summary>
        /// Accepts only a solid with exactly one non-null shell. Any other shape yields a new
        /// report carrying a single error, which is traced, and false. Otherwise the report
        /// returned is the one produced by shell validation.
        /// </summary>
        internal static bool ValidateSolidCandidate(Solid solid, string context, Action<string> trace, out BRepFaceLoopValidationReport report) {
            report = new BRepFaceLoopValidationReport();
            if (solid == null || solid.Shells == null || solid.Shells.Length != 1 || solid.Shells[0] == null) {
                report.Error(context + ": solid does not contain exactly one shell");
                TraceReport(trace, context, "solid candidate rejected", report);
                return false;
            }
            return ValidateShellCandidate(solid.Shells[0], context, trace, out report);
        }

        internal static bool ValidateShellCandidate(Shell shell, string context, Action<string> trace, out BRepFaceLoopValidationReport report) {
            // Derives a shell-scaled precision from the fixed floor. The core overload applies
            // CandidatePrecision again, which leaves an already raised value unchanged because it
            // only takes maxima.
            return ValidateShellCandidate(shell, CandidatePrecision(shell, Precision.eps * 100), context, trace, out report);
        }

        /// <summary>
        /// Tries up to four times and stops at the first success. The attempts run on the untouched
        /// shell, after stabilizing stored pcurves, after repairing pcurves from 3d curves, and
        /// after syncing vertex uv caches. Each repair mutates the shell in place and is kept even
        /// when the result is false. An attempt counts only when face-loop validation and
        /// face-local wire validation both pass. A wire failure returns false at once, without
        /// trying any later repair.
        /// </summary>
        internal static bool ValidateShellCandidate(Shell shell, double precision, string context, Action<string> trace, out BRepFaceLoopValidationReport report) {
            report = new BRepFaceLoopValidationReport();
            if (shell == null) {
                report.Error(context + ": shell is null");
                TraceReport(trace, context, "shell candidate rejected", report);
                return false;
            }
            // Raises the caller's precision to at least the shell-scaled value, so a tiny
            // requested precision cannot make validation stricter than the shell's size allows.
            precision = CandidatePrecision(shell, precision);

            // The first check runs on the shell as it is, so a valid shell is never modified.
            if (BRepFaceLoopValidator.ValidateShell(shell, precision, out report)) {
                if (ValidateShellWireLoops(shell, precision, out BRepFaceLoopValidationReport wireReport)) return true;
                report = wireReport;
                TraceReport(trace, context, "face-local wire loop validation failed", report);
                return false;
            }

            // Stabilization runs only after the first validation has failed. It rewrites stored
            // pcurves and may also rebuild edge 3d curves, as done in StabilizeShellStoredPCurves.
            int stabilized = StabilizeShellStoredPCurves(shell, precision, trace);
            if (stabilized > 0 && trace != null) trace(context + ": stored pcurves stabilized from face-local data: " + stabilized);
            if (BRepFaceLoopValidator.ValidateShell(shell, precision, out report)) {
                if (ValidateShellWireLoops(shell, precision, out BRepFaceLoopValidationReport wireReport)) return true;
                report = wireReport;
                TraceReport(trace, context, "face-local wire loop validation failed", report);
                return false;
            }

            // The repair is revalidated only when it changed at least one pcurve. A successful
            // repair with a count of zero falls through to the uv-cache step. So does a repair
            // whose revalidation fails, after tracing its report.
            if (BRepFaceLoopValidator.TryRepairShellPCurvesFrom3DCurves(shell, precision, out int repairedCount, out BRepFaceLoopValidationReport repairReport)) {
                if (repairedCount > 0) {
                    if (trace != null) trace(context + ": pcurves repaired from 3d curves: " + repairedCount);
                    if (BRepFaceLoopValidator.ValidateShell(shell, precision, out BRepFaceLoopValidationReport repairedReport)) {
                        if (ValidateShellWireLoops(shell, precision, out BRepFaceLoopValidationReport wireReport)) {
                            report = repairedReport;
                            return true;
                        }
                        report = wireReport;
                        TraceReport(trace, context, "face-local wire loop validation failed after pcurve repair", report);
                        return false;
                    }
                    report = repairedReport;
                    TraceReport(trace, context, "face-loop validation failed after pcurve repair", report);
                }
            } else if (repairReport.ErrorCount > 0) {
                TraceReport(trace, context, "pcurve repair rejected", repairReport);
            }

            // Runs the same way as the pcurve repair. Vertex uv data are synchronized from the
            // current pcurves, and the shell is revalidated only when something changed.
            if (BRepFaceLoopValidator.TrySynchronizeShellVertexUvFromPCurves(shell, precision, out int uvRepairedCount, out BRepFaceLoopValidationReport uvReport)) {
                if (uvRepairedCount > 0) {
                    if (trace != null) trace(context + ": vertex uv cache synchronized from pcurves: " + uvRepairedCount);
                    if (BRepFaceLoopValidator.ValidateShell(shell, precision, out BRepFaceLoopValidationReport uvValidationReport)) {
                        if (ValidateShellWireLoops(shell, precision, out BRepFaceLoopValidationReport wireReport)) {
                            report = uvValidationReport;
                            return true;
                        }
                        report = wireReport;
                        TraceReport(trace, context, "face-local wire loop validation failed after uv cache sync", report);
                        return false;
                    }
                    report = uvValidationReport;
                    TraceReport(trace, context, "face-loop validation failed after uv cache sync", report);
                }
            } else if (uvReport.ErrorCount > 0) {
                TraceReport(trace, context, "vertex uv cache sync rejected", uvReport);
            }

            // At this point report holds the last validation report assigned above. That is the
            // one from after stabilization, or from a failed revalidation after one of the
            // repairs.
            TraceReport(trace, context, "face-loop validation failed", report);
            return false;
        }

        /// <summary>
        /// Scales the tolerance to the face through EdgeReplacementTolerance, so the caller's
        /// precision is clamped into a size-relative band.
        /// </summary>
        internal static bool CanReplaceFaceEdge(Face face, Edge toReplace, Edge replaceWith, double precision, out string reason) {
            return CanReplaceFaceEdgeCore(face, toReplace, replaceWith, EdgeReplacementTolerance(face, precision), out reason);
        }

        /// <summary>
        /// A non-positive, NaN or infinite tolerance is replaced by the face-scaled default. A
        /// finite positive one is only floored at a fixed minimum and is not raised to the face
        /// scale.
        /// </summary>
        internal static bool CanReplaceFaceEdgeWithTolerance(Face face, Edge toReplace, Edge replaceWith, double tolerance, out string reason) {
            if (tolerance <= 0 || double.IsNaN(tolerance) || double.IsInfinity(tolerance)) tolerance = EdgeReplacementTolerance(face, Precision.eps);
            else tolerance = Math.Max(tolerance, Precision.eps * 1000);
            return CanReplaceFaceEdgeCore(face, toReplace, replaceWith, tolerance, out reason);
        }

        /// <summary>
        /// Also reports whether the replacement edge's vertices run in the same direction as the
        /// original's. A finite tolerance is raised to the face-scaled value but never lowered
        /// below what the caller gave.
        /// </summary>
        internal static bool TryPrepareFaceEdgeReplacement(Face face, Edge toReplace, Edge replaceWith, double tolerance, out bool sameDirection, out string reason) {
            if (tolerance <= 0 || double.IsNaN(tolerance) || double.IsInfinity(tolerance)) tolerance = EdgeReplacementTolerance(face, Precision.eps);
            else tolerance = Math.Max(tolerance, EdgeReplacementTolerance(face, tolerance));
            return CanReplaceFaceEdgeCore(face, toReplace, replaceWith, tolerance, out sameDirection, out reason);
        }

        private static bool CanReplaceFaceEdgeCore(Face face, Edge toReplace, Edge replaceWith, double tolerance, out string reason) {
            return CanReplaceFaceEdgeCore(face, toReplace, replaceWith, tolerance, out _, out reason);
        }

        /// <summary>
        /// Checks run in a fixed order: non-null inputs, then a pcurve of the source edge on the
        /// face (a lookup exception becomes the reason), then the 3d curves. The 3d curves must
        /// coincide within tolerance, and the replacement curve must lie on the face's surface
        /// within tolerance. The reason stays null on success.
        /// </summary>
        private static bool CanReplaceFaceEdgeCore(Face face, Edge toReplace, Edge replaceWith, double tolerance, out bool sameDirection, out string reason) {
            reason = null;
            sameDirection = true;
            if (face == null) { reason = "target face is null"; return false; }
            if ((toReplace == null) || (replaceWith == null)) { reason = "edge is null"; return false; }

            ICurve2D orientedPCurve = null;
            try {
                orientedPCurve = toReplace.Curve2D(face);
            } catch (Exception ex) {
                reason = "source pcurve lookup threw " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
            if (orientedPCurve == null) { reason = "source edge has no pcurve on target face"; return false; }
            // The direction is computed before any 3d check, so sameDirection is meaningful even
            // when both edges lack 3d curves and the method returns early.
            sameDirection = ReplacementHasSameVertexDirection(toReplace, replaceWith);

            // Two edges without 3d curves are accepted with no geometric comparison at all. A
            // mismatch, where only one has a curve, is rejected below.
            if ((toReplace.Curve3D == null) && (replaceWith.Curve3D == null)) return true;
            if ((toReplace.Curve3D == null) || (replaceWith.Curve3D == null)) { reason = "only one edge has a 3d curve"; return false; }

            if (!SameTrimmedCurve(toReplace.Curve3D, replaceWith.Curve3D, tolerance, out _, out double maxDistance)) {
                reason = "3d curves are not coincident within " + tolerance.ToString("R") + " maxDistance=" + maxDistance.ToString("R");
                return false;
            }

            // Only the replacement curve is measured against the surface, at five samples.
            // Exceptions from GetDistance or PointAt are not caught in that helper and leave this
            // method.
            double surfaceGap = MaxCurveSurfaceDistance(face, replaceWith.Curve3D);
            if (surfaceGap > tolerance) {
                reason = "replacement curve is not on the target surface; surfaceGap=" + surfaceGap.ToString("R") + " tol=" + tolerance.ToString("R");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Compares two sums of endpoint distances: matching pairs (1 to 1, 2 to 2) against swapped
        /// pairs, with ties counting as the same direction. For example, if toReplace runs from A
        /// to B and replaceWith starts near B and ends near A, the swapped sum is small and the
        /// result is false. Vertices are used first, then 3d curve endpoints. Without either, or
        /// when both throw, it returns true.
        /// </summary>
        private static bool ReplacementHasSameVertexDirection(Edge toReplace, Edge replaceWith) {
            try {
                if ((toReplace?.Vertex1 != null) && (toReplace.Vertex2 != null) && (replaceWith?.Vertex1 != null) && (replaceWith.Vertex2 != null)) {
                    double same = (replaceWith.Vertex1.Position | toReplace.Vertex1.Position) + (replaceWith.Vertex2.Position | toReplace.Vertex2.Position);
                    double reverse = (replaceWith.Vertex1.Position | toReplace.Vertex2.Position) + (replaceWith.Vertex2.Position | toReplace.Vertex1.Position);
                    return same <= reverse;
                }
            } catch { }
            try {
                if ((toReplace?.Curve3D != null) && (replaceWith?.Curve3D != null)) {
                    double same = (replaceWith.Curve3D.StartPoint | toReplace.Curve3D.StartPoint) + (replaceWith.Curve3D.EndPoint | toReplace.Curve3D.EndPoint);
                    double reverse = (replaceWith.Curve3D.StartPoint | toReplace.Curve3D.EndPoint) + (replaceWith.Curve3D.EndPoint | toReplace.Curve3D.StartPoint);
                    return same <= reverse;
                }
            } catch { }
            return true;
        }

        /// <summary>
        /// Projects the 3d curve onto the face and shifts it into the face area's periodic range.
        /// The result is accepted only when the parameter-aligned gap stays within 20 times the
        /// larger of the tolerance and the face-scaled tolerance. On any failure projected is null
        /// and reason says why.
        /// </summary>
        private static bool TryProjectReplacementCurveOnFace(Face face, ICurve curve3D, double tolerance, out ICurve2D projected, out string reason) {
            projected = null;
            reason = null;
            if ((face?.Surface == null) || (curve3D == null)) { reason = "missing projection context"; return false; }
            try {
                projected = face.Surface.GetProjectedCurve(curve3D, tolerance);
                if (projected == null) { reason = "surface projection returned null"; return false; }
                // A failed periodic adjustment is ignored, and the projection is kept as returned.
                try { SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), projected); } catch { }
                double gap = MaxPCurveToCurveDistance(face, projected, curve3D);
                double allowed = Math.Max(tolerance * 20, EdgeReplacementTolerance(face, tolerance) * 20);
                if (gap > allowed) {
                    reason = "projected pcurve gap too large=" + gap.ToString("R") + " allowed=" + allowed.ToString("R");
                    projected = null;
                    return false;
                }
                return true;
            } catch (Exception ex) {
                reason = ex.GetType().Name + ": " + ex.Message;
                projected = null;
                return false;
            }
        }

        /// <summary>
        /// Evaluates both curves at the same nine sample values, so it measures deviation at
        /// aligned parameters, not the geometric distance between the shapes. A reversed or
        /// differently parametrized curve of the same shape can give a large gap, which is why
        /// callers test both orientations. Null input or any exception gives positive infinity.
        /// </summary>
        private static double MaxPCurveToCurveDistance(Face face, ICurve2D pcurve, ICurve curve3D) {
            if ((face?.Surface == null) || (pcurve == null) || (curve3D == null)) return double.PositiveInfinity;
            double[] samples = new double[] { 0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1 };
            double max = 0.0;
            for (int i = 0; i < samples.Length; i++) {
                try {
                    double t = samples[i];
                    GeoPoint pcurvePoint = face.Surface.PointAt(pcurve.PointAt(t));
                    GeoPoint curvePoint = curve3D.PointAt(t);
                    double d = pcurvePoint | curvePoint;
                    if (d > max) max = d;
                } catch { return double.PositiveInfinity; }
            }
            return max;
        }

        /// <summary>
        /// Visits each edge-face pair of the shell once. Each ProjectedCurve or BSpline2D pcurve is
        /// replaced with an independent copy: an analytic projection, a line or arc fit, a sampled
        /// spline or a clone. The copy is checked against the edge's 3d curve, oriented to the
        /// vertices, and written into the matching primary or secondary slot. The count adds pcurve
        /// writes and successful 3d rebuilds, so one edge can contribute up to three.
        /// </summary>
        internal static int StabilizeShellStoredPCurves(Shell shell, double precision, Action<string> trace = null) {
            if (shell?.Faces == null) return 0;
            precision = CandidatePrecision(shell, precision);
            int changed = 0;
            // Keys on the edge and face together. An edge repeated in one face's edge list is
            // handled once, while the same edge is still handled again for its other face.
            HashSet<Tuple<Edge, Face>> visited = new HashSet<Tuple<Edge, Face>>();
            HashSet<Edge> changedEdges = new HashSet<Edge>();
            for (int faceIndex = 0; faceIndex < shell.Faces.Length; faceIndex++) {
                Face face = shell.Faces[faceIndex];
                if (face?.Surface == null) continue;
                Edge[] edges = null;
                try { edges = face.AllEdges; } catch { edges = null; }
                if (edges == null) continue;
                for (int edgeIndex = 0; edgeIndex < edges.Length; edgeIndex++) {
                    Edge edge = edges[edgeIndex];
                    if (edge == null) continue;
                    Tuple<Edge, Face> key = Tuple.Create(edge, face);
                    if (!visited.Add(key)) continue;
                    ICurve2D pcurve = null;
                    try { pcurve = edge.Curve2D(face); } catch { pcurve = null; }
                    // Pcurves of the analytic 2D types, and pcurves that cannot be read, are left
                    // exactly as stored.
                    if (pcurve == null || !RequiresIndependentStoredPCurve(pcurve)) continue;
                    ICurve2D independent = MakeIndependentStoredPCurve(face, edge, pcurve, precision);
                    if (independent == null) continue;
                    // Shifts the new pcurve into the face's Domain before the compatibility check,
                    // so periodic offsets do not inflate the measured gap.
                    try { SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, independent); } catch { }
                    // The check accepts either orientation, because orientation is chosen
                    // afterwards from the vertices. A rejection is traced with hash codes so the
                    // edge and face can be told apart in the log.
                    if (!IsStoredPCurveCompatibleWithEdge(face, edge, independent, precision, out double storedGap)) {
                        if (trace != null) trace("stored pcurve bake rejected edge=" + edge.GetHashCode() + " face=" + face.GetHashCode() + " gap=" + storedGap.ToString("R"));
                        continue;
                    }
                    bool forward = edge.Forward(face);
                    ICurve2D stored = ChooseStoredPCurveOrientation(independent, face, edge, forward);
                    // A write fails when the face is neither the edge's primary nor its secondary
                    // face. Such a pair is not counted and does not trigger a 3d rebuild.
                    if (SetStoredPCurveOnFace(edge, face, stored)) {
                        changed++;
                        changedEdges.Add(edge);
                    }
                }
            }
            // The 3d rebuild waits until every face has been processed, so both stored pcurves of
            // an edge are already stabilized when its curve is derived from them.
            foreach (Edge edge in changedEdges) {
                if (TryRebuildEdge3DFromStoredPCurves(edge, precision, out string edgeReason)) {
                    changed++;
                } else if (trace != null) {
                    trace("stored pcurve edge3d rebuild skipped edge=" + edge.GetHashCode() + " reason=" + edgeReason);
                }
            }
            return changed;
        }

        /// <summary>
        /// Entry point without face context, so line fitting is always allowed.
        /// </summary>
        internal static ICurve2D MakeIndependentStoredPCurve(ICurve2D source, double precision) {
            return MakeIndependentStoredPCurve(source, precision, true);
        }

        /// <summary>
        /// For an edge whose 3d curve is a Line or Ellipse, an analytic projection is tried first.
        /// Otherwise the fitting chain runs, where a plane allows a straight-line fit only when the
        /// edge's 3d curve is a Line. On any other surface the line fit is always allowed.
        /// </summary>
        private static ICurve2D MakeIndependentStoredPCurve(Face face, Edge edge, ICurve2D source, double precision) {
            if (TryProjectAnalyticCurveOnFace(face, edge, precision, out ICurve2D analytic)) return analytic;
            bool allowLineFit = (edge?.Curve3D is Line) || !(face?.Surface is PlaneSurface);
            return MakeIndependentStoredPCurve(source, precision, allowLineFit);
        }

        /// <summary>
        /// Picks the first that works: a clone of curves that do not need replacing, a line fit, an
        /// arc fit, a clone of a BSpline2D, a 64-segment sampled spline, and finally a clone. Any
        /// exception falls back to a clone, or to the source itself if cloning throws too.
        /// </summary>
        private static ICurve2D MakeIndependentStoredPCurve(ICurve2D source, double precision, bool allowLineFit) {
            if (source == null) return null;
            try {
                if (!RequiresIndependentStoredPCurve(source)) return source.Clone();
                // The fit tolerance scales with the source's chord length; see
                // IndependentPCurveTolerance.
                double tol = IndependentPCurveTolerance(source, precision);
                if (allowLineFit && TryFitLinePCurve(source, tol, out ICurve2D line)) return line;
                if (TryFitCircularArcPCurve(source, tol, out ICurve2D arc)) return arc;
                // A BSpline2D is kept only when no analytic fit is acceptable.
                if (source is BSpline2D) return source.Clone();
                ICurve2D sampled = MakeSampledSplinePCurve(source, tol);
                if (sampled != null) return sampled;
                return source.Clone();
            } catch {
                try { return source.Clone(); } catch { return source; }
            }
        }

        /// <summary>
        /// Only Line and Ellipse 3d curves are projected. If the projection needs replacing and
        /// fitting still leaves a ProjectedCurve or BSpline2D, the attempt fails and the caller
        /// falls back to fitting the stored pcurve instead.
        /// </summary>
        private static bool TryProjectAnalyticCurveOnFace(Face face, Edge edge, double precision, out ICurve2D pcurve) {
            pcurve = null;
            if ((face?.Surface == null) || (edge?.Curve3D == null)) return false;
            if (!(edge.Curve3D is Line) && !(edge.Curve3D is Ellipse)) return false;
            try {
                ICurve2D projected = face.Surface.GetProjectedCurve(edge.Curve3D, precision);
                if (projected == null) return false;
                if (RequiresIndependentStoredPCurve(projected)) {
                    bool allowFit = (edge.Curve3D is Line) || !(face.Surface is PlaneSurface);
                    projected = MakeIndependentStoredPCurve(projected, precision, allowFit);
                    if (projected == null || RequiresIndependentStoredPCurve(projected)) return false;
                }
                pcurve = projected;
                return true;
            } catch {
                pcurve = null;
                return false;
            }
        }

        /// <summary>
        /// True exactly for BSpline2D and for a type named ProjectedCurve, which is matched by name
        /// with an ordinal comparison. The analytic 2D types and every other type return false.
        /// </summary>
        private static bool RequiresIndependentStoredPCurve(ICurve2D curve) {
            if (curve == null) return false;
            if ((curve is Line2D) || (curve is Arc2D) || (curve is EllipseArc2D) || (curve is Circle2D) || (curve is Ellipse2D)) return false;
            if (string.Equals(curve.GetType().Name, "ProjectedCurve", StringComparison.Ordinal)) return true;
            if (curve is BSpline2D) {
                // BSpline pcurves are rebuilt or cloned so later replacement steps cannot mutate
                // already stored pcurves indirectly.
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns the largest of 20 times the precision, 1e-8 times the chord length (at least 1)
        /// and a fixed floor. For example, precision 1e-6 with chord 50 gives max(2e-5, 5e-7) =
        /// 2e-5 unless the floor is larger.
        /// </summary>
        private static double IndependentPCurveTolerance(ICurve2D curve, double precision) {
            double scale = 1.0;
            try { scale = Math.Max(curve.StartPoint | curve.EndPoint, 1.0); } catch { }
            return Math.Max(Math.Max(precision * 20, scale * 1e-8), Precision.eps * 1000);
        }

        /// <summary>
        /// Shared sample values. The line fit tests only the seven interior values, since both ends
        /// lie on the chord by construction. The arc fit tests all nine.
        /// </summary>
        private static readonly double[] IndependentPCurveSamples = new double[] { 0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1 };

        /// <summary>
        /// Accepts a straight line from start to end when every interior sample lies within
        /// max(tolerance, 1e-8 of the span) of that line by Geometry.DistPL. Curves whose ends
        /// coincide are rejected because the span is at most eps. The Line2D keeps the source's
        /// start-to-end direction.
        /// </summary>
        private static bool TryFitLinePCurve(ICurve2D source, double tolerance, out ICurve2D line) {
            line = null;
            try {
                GeoPoint2D start = source.StartPoint;
                GeoPoint2D end = source.EndPoint;
                double span = start | end;
                if (span <= Precision.eps) return false;
                double tol = Math.Max(tolerance, span * 1e-8);
                for (int i = 1; i < IndependentPCurveSamples.Length - 1; i++) {
                    GeoPoint2D p = source.PointAt(IndependentPCurveSamples[i]);
                    if (Geometry.DistPL(p, start, end) > tol) return false;
                }
                line = new Line2D(start, end);
                return true;
            } catch { return false; }
        }

        /// <summary>
        /// Builds an arc through the start, midpoint and end, then requires every sample to lie
        /// within max(tolerance, 1e-7 of the radius, floored at 1) of it. The position of each
        /// sample must also lie within the arc's parameter range. A closed source is rejected
        /// because its start and end coincide.
        /// </summary>
        private static bool TryFitCircularArcPCurve(ICurve2D source, double tolerance, out ICurve2D arc) {
            arc = null;
            try {
                GeoPoint2D start = source.StartPoint;
                GeoPoint2D mid = source.PointAt(0.5);
                GeoPoint2D end = source.EndPoint;
                if ((start | end) <= Precision.eps) return false;
                // From3Points can return null, for example for collinear points. The candidate is
                // then dropped.
                Arc2D candidate = Arc2D.From3Points(start, mid, end);
                if (candidate == null) return false;
                double radiusScale = Math.Max(candidate.Radius, 1.0);
                double tol = Math.Max(tolerance, radiusScale * 1e-7);
                for (int i = 0; i < IndependentPCurveSamples.Length; i++) {
                    GeoPoint2D p = source.PointAt(IndependentPCurveSamples[i]);
                    if (candidate.Distance(p) > tol) return false;
                    double uq = candidate.PositionOf(p);
                    if (!candidate.IsParameterOnCurve(uq)) return false;
                }
                arc = candidate;
                return true;
            } catch { return false; }
        }

        /// <summary>
        /// Samples 65 points at u = i/64. A point within max(0.1 of tolerance, eps) of the last
        /// kept point is skipped, except that the final sample overwrites the last kept point so
        /// the end is preserved. Fewer than two points returns a clone, two give a Line2D, and more
        /// give a BSpline2D of degree up to 3. Exceptions return null.
        /// </summary>
        private static ICurve2D MakeSampledSplinePCurve(ICurve2D source, double tolerance) {
            try {
                const int sampleCount = 64;
                List<GeoPoint2D> points = new List<GeoPoint2D>();
                for (int i = 0; i <= sampleCount; i++) {
                    double u = i / (double)sampleCount;
                    GeoPoint2D p = source.PointAt(u);
                    if (points.Count == 0 || (p | points[points.Count - 1]) > Math.Max(tolerance * 0.1, Precision.eps)) points.Add(p);
                    else if (i == sampleCount && points.Count > 0) points[points.Count - 1] = p;
                }
                if (points.Count < 2) return source.Clone();
                if (points.Count == 2) return new Line2D(points[0], points[1]);
                // The degree is capped by the point count. For example, three points give degree
                // 2.
                int degree = Math.Min(3, points.Count - 1);
                return new BSpline2D(points.ToArray(), degree, false);
            } catch { return null; }
        }

        /// <summary>
        /// A missing 3d curve cannot be compared, so the pcurve is accepted. Otherwise the smaller
        /// parameter-aligned gap of both orientations must be within max(50 times the face-scaled
        /// tolerance, 200 times the precision).
        /// </summary>
        private static bool IsStoredPCurveCompatibleWithEdge(Face face, Edge edge, ICurve2D pcurve, double precision, out double gap) {
            gap = double.PositiveInfinity;
            if ((face?.Surface == null) || (edge == null) || (pcurve == null)) return false;
            if (edge.Curve3D == null) return true;
            double tolerance = Math.Max(EdgeReplacementTolerance(face, precision) * 50, precision * 200);
            try {
                ICurve2D forward = pcurve.Clone();
                ICurve2D reversed = pcurve.Clone();
                reversed.Reverse();
                double directGap = MaxPCurveToCurveDistance(face, forward, edge.Curve3D);
                double reversedGap = MaxPCurveToCurveDistance(face, reversed, edge.Curve3D);
                gap = Math.Min(directGap, reversedGap);
                return gap <= tolerance;
            } catch { return false; }
        }

        /// <summary>
        /// The primary slot is checked first. A face that is both primary and secondary therefore
        /// only gets its primary pcurve replaced.
        /// </summary>
        private static bool SetStoredPCurveOnFace(Edge edge, Face face, ICurve2D pcurve) {
            if ((edge == null) || (face == null) || (pcurve == null)) return false;
            if (ReferenceEquals(edge.PrimaryFace, face)) {
                edge.PrimaryCurve2D = pcurve;
                return true;
            }
            if (ReferenceEquals(edge.SecondaryFace, face)) {
                edge.SecondaryCurve2D = pcurve;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Rebuilds the edge's 3d curve from its stored pcurves, each first oriented by the edge's
        /// Forward flag on its face. With two faces the pair goes through
        /// TryBuildCanonicalCurveFromStoredPCurves. With one face, Make3dCurve is used, falling
        /// back to a SurfaceCurve. Nothing on the edge changes before Curve3D is assigned. After
        /// that, both pcurves are re-stabilized and reoriented.
        /// </summary>
        private static bool TryRebuildEdge3DFromStoredPCurves(Edge edge, double precision, out string reason) {
            reason = null;
            if (edge == null) { reason = "edge is null"; return false; }
            Face firstFace = edge.PrimaryFace;
            ICurve2D firstCurve = edge.PrimaryCurve2D;
            if ((firstFace?.Surface == null) || (firstCurve == null)) { reason = "missing primary face or pcurve"; return false; }
            try {
                ICurve2D orientedFirst = firstCurve.Clone();
                if (!edge.Forward(firstFace)) orientedFirst.Reverse();
                ICurve rebuilt = null;
                ICurve2D cleanFirst = null, cleanSecond = null;
                Face secondFace = edge.SecondaryFace;
                ICurve2D secondCurve = edge.SecondaryCurve2D;
                if ((secondFace?.Surface != null) && (secondCurve != null)) {
                    ICurve2D orientedSecond = secondCurve.Clone();
                    if (!edge.Forward(secondFace)) orientedSecond.Reverse();
                    // Allows at least 1e-5 or 200 times the precision, and more when 50 times
                    // either face's scaled tolerance is larger. For example, precision 1e-7 on
                    // small faces gives 1e-5.
                    double allowed = Math.Max(Math.Max(precision * 200, 1e-5), Math.Max(EdgeReplacementTolerance(firstFace, precision), EdgeReplacementTolerance(secondFace, precision)) * 50);
                    if (!TryBuildCanonicalCurveFromStoredPCurves(firstFace, orientedFirst, secondFace, orientedSecond, allowed, out rebuilt, out cleanFirst, out cleanSecond, out reason))
                        return false;
                } else {
                    cleanFirst = orientedFirst.Clone();
                    rebuilt = firstFace.Surface.Make3dCurve(cleanFirst);
                    if (rebuilt == null)
                        rebuilt = new SurfaceCurve(firstFace.Surface, cleanFirst.Clone());
                }
                if (rebuilt == null) { reason = "3d rebuild returned null"; return false; }
                if ((edge.Vertex1 != null) && (edge.Vertex2 != null)) {
                    double forward = (rebuilt.StartPoint | edge.Vertex1.Position) + (rebuilt.EndPoint | edge.Vertex2.Position);
                    double reverse = (rebuilt.StartPoint | edge.Vertex2.Position) + (rebuilt.EndPoint | edge.Vertex1.Position);
                    // The rebuilt curve is flipped only when swapped vertex matching is better by
                    // more than eps. For example, forward 0.3 against reverse 0.01 flips it. The
                    // clean pcurves are flipped with it so they keep following the 3d curve.
                    if (reverse + Precision.eps < forward) {
                        rebuilt.Reverse();
                        if (cleanFirst != null) cleanFirst.Reverse();
                        if (cleanSecond != null) cleanSecond.Reverse();
                    }
                }
                edge.Curve3D = rebuilt;
                if (cleanFirst != null) {
                    // The new pcurves pass through the same independence, periodic-shift and
                    // vertex-orientation steps as in StabilizeShellStoredPCurves, so both slots
                    // end up consistent with the new 3d curve.
                    ICurve2D independentFirst = MakeIndependentStoredPCurve(firstFace, edge, cleanFirst, precision);
                    try { SurfaceHelper.AdjustPeriodic(firstFace.Surface, firstFace.Domain, independentFirst); } catch { }
                    edge.PrimaryCurve2D = ChooseStoredPCurveOrientation(independentFirst, firstFace, edge, edge.Forward(firstFace));
                }
                if ((secondFace?.Surface != null) && (cleanSecond != null)) {
                    ICurve2D independentSecond = MakeIndependentStoredPCurve(secondFace, edge, cleanSecond, precision);
                    try { SurfaceHelper.AdjustPeriodic(secondFace.Surface, secondFace.Domain, independentSecond); } catch { }
                    edge.SecondaryCurve2D = ChooseStoredPCurveOrientation(independentSecond, secondFace, edge, edge.Forward(secondFace));
                }
                return true;
            } catch (Exception ex) {
                reason = ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Builds a shared 3d curve and both face pcurves from a stored pcurve pair: a plane-plane line,
        /// an analytic curve, or an interpolated dual-surface curve, in this order.
        /// </summary>
        internal static bool TryBuildCanonicalCurveFromStoredPCurves(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve,
            double allowed, out ICurve curve3D, out ICurve2D curveOnFirst, out ICurve2D curveOnSecond, out string reason)
        {
            // Defaults to deriving the 3d curve from the first face's surface when the dual-curve
            // path is used.
            return TryBuildCanonicalCurveFromStoredPCurves(firstFace, firstCurve, secondFace, secondCurve, allowed,
                derive3DFromFirstFace: true, out curve3D, out curveOnFirst, out curveOnSecond, out reason);
        }

        /// <summary>
        /// Tries a plane-plane line, then an analytic curve, then an interpolated dual-surface
        /// curve. On the dual path the returned pcurves are clones of the dual curve's. The 3d
        /// curve is either a SurfaceCurve over the first face's surface or the dual curve itself,
        /// chosen by derive3DFromFirstFace. When all paths fail, the most specific reason is kept:
        /// dual, then analytic, then plane.
        /// </summary>
        internal static bool TryBuildCanonicalCurveFromStoredPCurves(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve,
            double allowed, bool derive3DFromFirstFace, out ICurve curve3D, out ICurve2D curveOnFirst, out ICurve2D curveOnSecond, out string reason)
        {
            curve3D = null; curveOnFirst = null; curveOnSecond = null; reason = null;
            if (TryBuildPlanePlaneLineFromStoredPCurves(firstFace, firstCurve, secondFace, secondCurve, allowed, out Line line, out ICurve2D planeFirstPCurve, out ICurve2D planeSecondPCurve, out string planeReason)) {
                curve3D = line;
                curveOnFirst = planeFirstPCurve;
                curveOnSecond = planeSecondPCurve;
                return true;
            }

            if (TryBuildAnalyticCurveFromStoredPCurves(firstFace, firstCurve, secondFace, secondCurve, allowed, out ICurve analyticCurve3D, out ICurve2D analyticFirstPCurve, out ICurve2D analyticSecondPCurve, out string analyticReason)) {
                curve3D = analyticCurve3D;
                curveOnFirst = analyticFirstPCurve;
                curveOnSecond = analyticSecondPCurve;
                return true;
            }

            if (!TryBuildDualCurveFromStoredPCurves(firstFace, firstCurve, secondFace, secondCurve, allowed, out InterpolatedDualSurfaceCurve dual, out string dualReason)) {
                reason = dualReason ?? analyticReason ?? planeReason;
                return false;
            }
            ICurve2D storedFirstPCurve = dual.CurveOnSurface1;
            ICurve2D storedSecondPCurve = dual.CurveOnSurface2;
            if (storedFirstPCurve == null || storedSecondPCurve == null) { reason = "dual pcurve rebuild returned missing pcurves"; return false; }
            curveOnFirst = storedFirstPCurve.Clone();
            curveOnSecond = storedSecondPCurve.Clone();
            if (derive3DFromFirstFace) curve3D = new SurfaceCurve(firstFace.Surface, storedFirstPCurve.Clone());
            else curve3D = dual;
            return true;
        }

        /// <summary>
        /// Tries four candidates, with each face in turn as the source and the source pcurve in
        /// both orientations. The lowest score wins. When none qualifies, reason keeps the message
        /// of the last rejected candidate, or a generic message if none set one.
        /// </summary>
        private static bool TryBuildAnalyticCurveFromStoredPCurves(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve,
            double allowed, out ICurve curve3D, out ICurve2D curveOnFirst, out ICurve2D curveOnSecond, out string reason)
        {
            curve3D = null; curveOnFirst = null; curveOnSecond = null; reason = null;
            if ((firstFace?.Surface == null) || (secondFace?.Surface == null) || (firstCurve == null) || (secondCurve == null)) {
                reason = "invalid analytic pcurve context"; return false;
            }

            AnalyticStoredPCurveCandidate best = null;
            // The flags are sourceIsFirst and reverseSource. sourceIsFirst keeps the outputs
            // mapped to firstFace and secondFace whichever face supplied the analytic curve.
            TryAddAnalyticStoredPCurveCandidate(firstFace, firstCurve, secondFace, secondCurve, true, false, allowed, ref best, ref reason);
            TryAddAnalyticStoredPCurveCandidate(firstFace, firstCurve, secondFace, secondCurve, true, true, allowed, ref best, ref reason);
            TryAddAnalyticStoredPCurveCandidate(secondFace, secondCurve, firstFace, firstCurve, false, false, allowed, ref best, ref reason);
            TryAddAnalyticStoredPCurveCandidate(secondFace, secondCurve, firstFace, firstCurve, false, true, allowed, ref best, ref reason);
            if (best == null) {
                if (string.IsNullOrEmpty(reason)) reason = "no analytic pcurve candidate";
                return false;
            }
            curve3D = best.Curve3D;
            curveOnFirst = best.CurveOnFirst;
            curveOnSecond = best.CurveOnSecond;
            return true;
        }

        /// <summary>
        /// One analytic rebuild option. The 3d curve and both pcurves are already mapped to the
        /// first and second faces, and Score is the weighted gap used for ranking.
        /// </summary>
        private class AnalyticStoredPCurveCandidate {
            public ICurve Curve3D;
            public ICurve2D CurveOnFirst;
            public ICurve2D CurveOnSecond;
            public double Score;
        }

        /// <summary>
        /// The source pcurve must be one of the analytic 2D types, and its 3d image must be an open
        /// Line or Ellipse. The source's own gap must be within 20 times the tolerance. The target
        /// pcurve comes from projecting onto the target face, or from the existing target pcurve
        /// when that fits better. Failures only set reason and leave best unchanged.
        /// </summary>
        private static void TryAddAnalyticStoredPCurveCandidate(Face sourceFace, ICurve2D sourceCurve, Face targetFace, ICurve2D targetCurve,
            bool sourceIsFirst, bool reverseSource, double allowed, ref AnalyticStoredPCurveCandidate best, ref string reason) {
            if (!IsAnalyticStoredPCurveSource(sourceCurve)) return;
            try {
                ICurve2D source = sourceCurve.Clone();
                if (reverseSource) source.Reverse();
                ICurve curve3D = sourceFace.Surface.Make3dCurve(source);
                if (!IsReliableAnalyticCurve3D(curve3D)) return;
                // A closed or zero-length 3d image is rejected, because start and end cannot then
                // locate the edge.
                if (((curve3D.StartPoint) | (curve3D.EndPoint)) <= Precision.eps) return;
                // The largest of the allowed gap, a fixed floor and the source face's scaled
                // tolerance.
                double tolerance = Math.Max(Math.Max(allowed, Precision.eps * 1000), EdgeReplacementTolerance(sourceFace, allowed));
                double sourceGap = MaxPCurveToCurveDistance(sourceFace, source, curve3D);
                if (!IsFiniteParameter(sourceGap) || (sourceGap > tolerance * 20)) { reason = "analytic source pcurve gap=" + sourceGap.ToString("R"); return; }

                ICurve2D target = null;
                double targetGap = double.PositiveInfinity;
                if (TryProjectReplacementCurveOnFace(targetFace, curve3D, tolerance, out ICurve2D projected, out _)) {
                    // As elsewhere, a straight-line fit on a plane is allowed only for a Line.
                    target = MakeIndependentStoredPCurve(projected, tolerance, !(targetFace.Surface is PlaneSurface) || (curve3D is Line));
                    targetGap = MaxPCurveToCurveDistance(targetFace, target, curve3D);
                }
                // The existing target pcurve replaces the projection only when its gap is smaller
                // by more than eps. Ties keep the projected one.
                if ((targetCurve != null) && TryChooseExistingPCurveForAnalyticCurve(targetFace, targetCurve, curve3D, tolerance, out ICurve2D existing, out double existingGap) && (existingGap + Precision.eps < targetGap)) {
                    target = existing;
                    targetGap = existingGap;
                }
                if (target == null || !IsFiniteParameter(targetGap) || (targetGap > tolerance * 20)) { reason = "analytic target pcurve gap=" + targetGap.ToString("R"); return; }

                // The ranking starts from the worse of the two gaps. For example, gaps 1e-6 and
                // 3e-6 from a plane source onto a cylinder give 3e-6, which is doubled to 6e-6
                // before the pcurve-type factors.
                double score = Math.Max(sourceGap, targetGap);
                // Prefer candidates derived from curved surfaces over those derived from planes.
                if ((sourceFace.Surface is PlaneSurface) && !(targetFace.Surface is PlaneSurface)) score *= 2.0;
                if (!(sourceFace.Surface is PlaneSurface) && (targetFace.Surface is PlaneSurface)) score *= 0.5;
                if (RequiresIndependentStoredPCurve(sourceCurve)) score *= 2.0;
                if (!RequiresIndependentStoredPCurve(sourceCurve)) score *= 0.75;
                AnalyticStoredPCurveCandidate candidate = new AnalyticStoredPCurveCandidate {
                    Curve3D = curve3D,
                    CurveOnFirst = sourceIsFirst ? source : target,
                    CurveOnSecond = sourceIsFirst ? target : source,
                    Score = score
                };
                // A candidate must beat the current best by more than eps. On ties the earlier
                // call wins: first face as source, forward orientation first.
                if ((best == null) || (candidate.Score + Precision.eps < best.Score)) best = candidate;
            } catch (Exception ex) { reason = ex.GetType().Name + ": " + ex.Message; }
        }

        /// <summary>
        /// The 2D curve types accepted as sources for analytic 3d reconstruction.
        /// </summary>
        private static bool IsAnalyticStoredPCurveSource(ICurve2D curve) {
            return (curve is Line2D) || (curve is Arc2D) || (curve is Circle2D) || (curve is EllipseArc2D) || (curve is Ellipse2D);
        }

        /// <summary>
        /// Only lines and ellipses count as analytic 3d results; any other type returned by
        /// Make3dCurve is discarded.
        /// </summary>
        private static bool IsReliableAnalyticCurve3D(ICurve curve) {
            return (curve is Line) || (curve is Ellipse);
        }

        /// <summary>
        /// Measures the existing pcurve in both orientations against the 3d curve and keeps the
        /// smaller parameter-aligned gap, preferring forward unless reversed is better by more than
        /// eps. It succeeds when that gap is finite and within max(20 times the tolerance, a fixed
        /// floor). Both choices are clones, so the caller's pcurve is not reversed.
        /// </summary>
        private static bool TryChooseExistingPCurveForAnalyticCurve(Face face, ICurve2D source, ICurve curve3D, double tolerance, out ICurve2D chosen, out double gap) {
            chosen = null; gap = double.PositiveInfinity;
            if ((face?.Surface == null) || (source == null) || (curve3D == null)) return false;
            try {
                ICurve2D forward = source.Clone();
                ICurve2D reversed = source.Clone(); reversed.Reverse();
                double forwardGap = MaxPCurveToCurveDistance(face, forward, curve3D);
                double reversedGap = MaxPCurveToCurveDistance(face, reversed, curve3D);
                if (reversedGap + Precision.eps < forwardGap) { chosen = reversed; gap = reversedGap; } else { chosen = forward; gap = forwardGap; }
                return IsFiniteParameter(gap) && (gap <= Math.Max(tolerance * 20, Precision.eps * 1000));
            } catch { chosen = null; gap = double.PositiveInfinity; return false; }
        }

        /// <summary>
        /// Applies only when both faces are planar. The pcurve pair is sampled in both
        /// orientations, and the one with the smaller point-pair gap is kept, with direct winning
        /// ties within eps. The gap must be within allowed, the points must span a non-zero
        /// distance and every interior point must lie near the chord. The line joins the first and
        /// last points, and its pcurves are its projections onto the two planes.
        /// </summary>
        private static bool TryBuildPlanePlaneLineFromStoredPCurves(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve,
            double allowed, out Line line, out ICurve2D curveOnFirst, out ICurve2D curveOnSecond, out string reason)
        {
            line = null; curveOnFirst = null; curveOnSecond = null; reason = null;
            if (!(firstFace?.Surface is PlaneSurface) || !(secondFace?.Surface is PlaneSurface)) { reason = "not a plane-plane edge"; return false; }

            double directGap = double.PositiveInfinity;
            string directReason = null;
            if (!TryEvaluateStoredPCurvePair(firstFace, firstCurve, secondFace, secondCurve, reverseSecond: false, out List<GeoPoint> directPoints, out _, out _, out directGap, out directReason))
                directGap = double.PositiveInfinity;

            double reverseGap = double.PositiveInfinity;
            string reverseReason = null;
            if (!TryEvaluateStoredPCurvePair(firstFace, firstCurve, secondFace, secondCurve, reverseSecond: true, out List<GeoPoint> reversePoints, out _, out _, out reverseGap, out reverseReason))
                reverseGap = double.PositiveInfinity;

            bool useReverse = reverseGap + Precision.eps < directGap;
            double gap = useReverse ? reverseGap : directGap;
            List<GeoPoint> evaluated = useReverse ? reversePoints : directPoints;
            if (double.IsInfinity(gap) || double.IsNaN(gap) || (evaluated == null) || (evaluated.Count < 2)) {
                reason = "plane-plane pcurve evaluation failed: direct=" + directReason + "; reverse=" + reverseReason;
                return false;
            }
            if (gap > allowed) { reason = "plane-plane pcurve gap=" + gap.ToString("R") + ">tol=" + allowed.ToString("R"); return false; }

            // The endpoints are the first and last points recorded by TryEvaluateStoredPCurvePair
            // for the chosen orientation.
            GeoPoint start = evaluated[0];
            GeoPoint end = evaluated[evaluated.Count - 1];
            double span = start | end;
            if (span <= Precision.eps) { reason = "plane-plane line endpoints collapsed"; return false; }
            // The straightness limit is at least allowed, 1e-8 of the span, or a fixed floor. For
            // example, a span of 10 with allowed 1e-5 tolerates 1e-5 deviation.
            double maxLineDeviation = Math.Max(Math.Max(allowed, span * 1e-8), Precision.eps * 1000);
            for (int i = 1; i < evaluated.Count - 1; i++) {
                if (Geometry.DistPL(evaluated[i], start, end) > maxLineDeviation) {
                    reason = "plane-plane stored pcurves are not straight";
                    return false;
                }
            }

            line = Line.TwoPoints(start, end);
            if (line == null) { reason = "plane-plane line creation failed"; return false; }
            curveOnFirst = firstFace.Surface.GetProjectedCurve(line, maxLineDeviation);
            curveOnSecond = secondFace.Surface.GetProjectedCurve(line, maxLineDeviation);
            if (curveOnFirst == null || curveOnSecond == null) { reason = "plane-plane line projection failed"; return false; }
            return true;
        }

        /// <summary>
        /// Reconstructs the 3d curve from a stored pcurve pair on two faces, using the orientation of the
        /// second pcurve that gives the smaller point-pair gap.
        /// </summary>
        internal static bool TryBuildDualCurveFromStoredPCurves(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve,
            double allowed, out InterpolatedDualSurfaceCurve curve3D, out string reason)
        {
            // Null faces, surfaces or curves fail at once, without sampling.
            curve3D = null; reason = null;
            if ((firstFace?.Surface == null) || (secondFace?.Surface == null) || (firstCurve == null) || (secondCurve == null)) {
                reason = "invalid pcurve pair context"; return false; }

            double pairGap = double.PositiveInfinity;
            string directReason = null;
            if (!TryEvaluateStoredPCurvePair(firstFace, firstCurve, secondFace, secondCurve, reverseSecond: false,
                out List<GeoPoint> directPoints, out List<GeoPoint2D> directFirstUvs, out List<GeoPoint2D> directSecondUvs,
                out double directGap, out directReason))
                directGap = double.PositiveInfinity;

            double reverseGap = double.PositiveInfinity;
            string reverseReason = null;
            if (!TryEvaluateStoredPCurvePair(firstFace, firstCurve, secondFace, secondCurve, reverseSecond: true,
                out List<GeoPoint> reversePoints, out List<GeoPoint2D> reverseFirstUvs, out List<GeoPoint2D> reverseSecondUvs,
                out double measuredReverseGap, out reverseReason))
                measuredReverseGap = double.PositiveInfinity;
            reverseGap = measuredReverseGap;

            // The reversed pairing is used only when it is better by more than eps, so nearly
            // symmetric pairs keep the direct orientation.
            bool useReverse = reverseGap + Precision.eps < directGap;
            pairGap = useReverse ? reverseGap : directGap;
            if (double.IsInfinity(pairGap) || double.IsNaN(pairGap)) { reason = "stored pcurve pair evaluation failed: direct=" + directReason + "; reverse=" + reverseReason; return false; }
            if (pairGap > allowed) { reason = "pcPairGap=" + pairGap.ToString("R") + ">tol=" + allowed.ToString("R"); return false; }

            // The uv lists come from the same orientation as the points. When reversed, the second
            // list holds uvs on the reversed copy of the second pcurve, so all three lists stay
            // aligned index by index.
            List<GeoPoint2D> sampledFirstUvs = useReverse ? reverseFirstUvs : directFirstUvs;
            List<GeoPoint2D> sampledSecondUvs = useReverse ? reverseSecondUvs : directSecondUvs;
            // Each surface gets a construction domain that covers its face, its pcurve and every
            // sampled uv. The dual curve can then evaluate every sample inside its domain.
            BoundingRect firstDomain = ConstructionDomainFromStoredPCurve(firstFace, firstCurve, sampledFirstUvs, allowed);
            BoundingRect secondDomain = ConstructionDomainFromStoredPCurve(secondFace, secondCurve, sampledSecondUvs, allowed);
            curve3D = new InterpolatedDualSurfaceCurve(firstFace.Surface, firstDomain, secondFace.Surface, secondDomain, useReverse ? reversePoints : directPoints,
                sampledFirstUvs, sampledSecondUvs, false);
            return true;
        }


        private static BoundingRect ConstructionDomainFromStoredPCurve(Face face, ICurve2D curve, IReadOnlyList<GeoPoint2D> sampledUvs, double tolerance) {
            // Combine the face domain, the pcurve's own extent and the finite sampled uvs,
            // then inflate the result a little.
            BoundingRect domain = BoundingRect.EmptyBoundingRect;
            try {
                BoundingRect faceDomain = face.Area.GetExtent();
                if (IsUsableConstructionDomain(faceDomain)) domain.MinMax(faceDomain);
            } catch { }
            try {
                BoundingRect pcurveDomain = curve.GetExtent();
                if (IsUsableConstructionDomain(pcurveDomain)) domain.MinMax(pcurveDomain);
            } catch { }
            if (sampledUvs != null) {
                for (int i = 0; i < sampledUvs.Count; i++) {
                    GeoPoint2D uv = sampledUvs[i];
                    if (!IsFiniteUv(uv)) continue;
                    domain.MinMax(uv);
                }
            }
            if (!IsUsableConstructionDomain(domain)) {
                // Never produce reversed or degenerate BoundingRect values here; fall back to a unit domain.
                domain = new BoundingRect(-1.0, -1.0, 1.0, 1.0);
                return domain;
            }
            // Inflates each direction by 5% of its span, but at least minInflate. For example, a
            // domain of [0,10] by [0,2] with tolerance 1e-5 gets 0.5 in u and 0.1 in v. A
            // zero-span direction still grows by minInflate.
            double spanU = Math.Abs(domain.Right - domain.Left);
            double spanV = Math.Abs(domain.Top - domain.Bottom);
            double scale = Math.Max(Math.Max(Math.Abs(domain.Left), Math.Abs(domain.Right)), Math.Max(Math.Abs(domain.Bottom), Math.Abs(domain.Top)));
            double minInflate = Math.Max(Math.Max(Math.Abs(tolerance) * 10.0, Precision.eps * 1000.0), Math.Max(scale, 1.0) * 1e-10);
            double inflateU = Math.Max(spanU * 0.05, minInflate);
            double inflateV = Math.Max(spanV * 0.05, minInflate);
            domain.Inflate(inflateU, inflateV);
            return domain;
        }

        /// <summary>
        /// Usable means non-empty, with all four bounds finite and the minimum bounds not above the
        /// maximum ones.
        /// </summary>
        private static bool IsUsableConstructionDomain(BoundingRect domain) {
            if (domain.IsEmpty()) return false;
            if (!IsFiniteValue(domain.Left) || !IsFiniteValue(domain.Right) || !IsFiniteValue(domain.Bottom) || !IsFiniteValue(domain.Top)) return false;
            return domain.Left <= domain.Right && domain.Bottom <= domain.Top;
        }

        private static bool IsFiniteUv(GeoPoint2D uv) {
            return IsFiniteValue(uv.x) && IsFiniteValue(uv.y);
        }

        private static bool IsFiniteValue(double value) {
            return !double.IsNaN(value) && !double.IsInfinity(value);
        }

        /// <summary>
        /// Reports the smaller point-pair gap of the two orientations of the second pcurve. It is
        /// false only when both evaluations fail or give a non-finite gap.
        /// </summary>
        internal static bool TryMeasureStoredPCurvePairGap(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve, out double bestGap) {
            bestGap = double.PositiveInfinity;
            double directGap, reverseGap;
            if (!TryEvaluateStoredPCurvePair(firstFace, firstCurve, secondFace, secondCurve, false, out _, out _, out _, out directGap, out string directReason)) directGap = double.PositiveInfinity;
            if (!TryEvaluateStoredPCurvePair(firstFace, firstCurve, secondFace, secondCurve, true, out _, out _, out _, out reverseGap, out string reverseReason)) reverseGap = double.PositiveInfinity;
            bestGap = Math.Min(directGap, reverseGap);
            return !double.IsNaN(bestGap) && !double.IsInfinity(bestGap);
        }

        /// <summary>
        /// Samples the first pcurve at nine parameters and maps each to 3d on the first surface. It
        /// then finds the closest point on the second pcurve, seeded with the same parameter.
        /// maxGap is the largest of these 3d distances. The three output lists are filled in step.
        /// Any unmatched sample fails the whole evaluation, and the caller's second curve is never
        /// reversed because a clone is used.
        /// </summary>
        private static bool TryEvaluateStoredPCurvePair(Face firstFace, ICurve2D firstCurve, Face secondFace, ICurve2D secondCurve,
            bool reverseSecond, out List<GeoPoint> points, out List<GeoPoint2D> firstUvs, out List<GeoPoint2D> secondUvs,
            out double maxGap, out string reason)
        {
            points = null; firstUvs = null; secondUvs = null; maxGap = double.PositiveInfinity; reason = null;
            try {
                ICurve2D secondLocal = secondCurve.Clone();
                if (reverseSecond) secondLocal.Reverse();
                double[] parameters = new double[] { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 };
                points = new List<GeoPoint>(parameters.Length);
                firstUvs = new List<GeoPoint2D>(parameters.Length);
                secondUvs = new List<GeoPoint2D>(parameters.Length);
                maxGap = 0.0;
                // Sample the first stored pcurve, find the closest parameter on the second
                // pcurve for that 3d point, and record the point-pair gap.
                for (int i = 0; i < parameters.Length; i++) {
                    double firstU = parameters[i];
                    GeoPoint2D firstUv = firstCurve.PointAt(firstU);
                    GeoPoint firstPoint = firstFace.Surface.PointAt(firstUv);
                    if (!TrySurfaceClosestParameterOnPCurve(secondFace, secondLocal, firstPoint, firstU, out double secondU, out double gap)) {
                        reason = "second pcurve closest parameter failed"; return false;
                    }
                    GeoPoint2D secondUv = secondLocal.PointAt(secondU);
                    GeoPoint secondPoint = secondFace.Surface.PointAt(secondUv);
                    if (gap > maxGap) maxGap = gap;
                    // Each stored point is built from both surface points of the pair, so it
                    // depends on both faces rather than on the first surface alone.
                    points.Add(new GeoPoint(firstPoint, secondPoint));
                    firstUvs.Add(firstUv);
                    secondUvs.Add(secondUv);
                }
                return true;
            } catch (Exception ex) { reason = ex.GetType().Name + ": " + ex.Message; return false; }
        }

        /// <summary>
        /// Finds the parameter on a pcurve whose surface point is nearest to target. It scans 65
        /// samples, tries the preferred seed, then runs 20 ternary-search steps within one sample
        /// step on either side of the best. For example, a best value at 0.5 gives the bracket
        /// [0.484375, 0.515625], which shrinks by 2/3 per step to about 9.4e-6 wide. Only strict
        /// improvements replace the best, so the final value is never worse than the scan.
        /// </summary>
        private static bool TrySurfaceClosestParameterOnPCurve(Face face, ICurve2D curve, GeoPoint target, double preferred,
            out double parameter, out double distance) {
            parameter = double.NaN; distance = double.PositiveInfinity;
            if ((face?.Surface == null) || (curve == null)) return false;
            const int globalSamples = 64;
            for (int i = 0; i <= globalSamples; i++) {
                double u = i / (double)globalSamples;
                double d = SurfacePCurveDistanceAt(face, curve, target, u);
                if (d < distance) { distance = d; parameter = u; }
            }
            // A previous pair can be a better seed than this coarse scan, but do
            // not let it hide a lower-gap branch found elsewhere in the curve.
            if (IsFiniteParameter(preferred)) {
                double seedDistance = SurfacePCurveDistanceAt(face, curve, target, Clamp01(preferred));
                if (seedDistance < distance) { distance = seedDistance; parameter = Clamp01(preferred); }
            }
            // The parameter stays NaN only if every scanned distance was infinite, for example
            // when each surface evaluation threw.
            if (!IsFiniteParameter(parameter)) return false;

            double left = Math.Max(0.0, parameter - (1.0 / globalSamples));
            double right = Math.Min(1.0, parameter + (1.0 / globalSamples));
            for (int iter = 0; iter < 20; iter++) {
                double m1 = left + (right - left) / 3.0;
                double m2 = right - (right - left) / 3.0;
                double d1 = SurfacePCurveDistanceAt(face, curve, target, m1);
                double d2 = SurfacePCurveDistanceAt(face, curve, target, m2);
                if (d1 < d2) {
                    right = m2;
                    if (d1 < distance) { distance = d1; parameter = m1; }
                } else {
                    left = m1;
                    if (d2 < distance) { distance = d2; parameter = m2; }
                }
            }
            parameter = Clamp01(parameter);
            return IsFiniteParameter(distance);
        }

        /// <summary>
        /// The parameter is clamped into [0,1], and evaluation errors count as infinitely far, so
        /// the searches above simply skip them.
        /// </summary>
        private static double SurfacePCurveDistanceAt(Face face, ICurve2D curve, GeoPoint target, double parameter) {
            try {
                GeoPoint2D uv = curve.PointAt(Clamp01(parameter));
                GeoPoint point = face.Surface.PointAt(uv);
                return point | target;
            } catch { return double.PositiveInfinity; }
        }

        /// <summary>
        /// NaN is returned unchanged because both comparisons are false. Callers check
        /// IsFiniteParameter before relying on the result.
        /// </summary>
        private static double Clamp01(double parameter) {
            if (parameter <= 0.0) return 0.0;
            if (parameter >= 1.0) return 1.0;
            return parameter;
        }

        /// <summary>
        /// Returns the reversed clone only when it matches the edge vertices better by more than
        /// eps. Otherwise the same instance passed in is returned, not a copy. Exceptions or
        /// missing vertices keep the direct curve.
        /// </summary>
        private static ICurve2D ChooseStoredPCurveOrientation(ICurve2D curve, Face face, Edge edge, bool forward) {
            if (curve == null || face?.Surface == null || edge == null) return curve;
            ICurve2D direct = curve;
            ICurve2D reversed = null;
            try {
                reversed = curve.Clone();
                reversed.Reverse();
                double directGap = StoredPCurveVertexGap(direct, face, edge, forward);
                double reversedGap = StoredPCurveVertexGap(reversed, face, edge, forward);
                if (reversedGap + Precision.eps < directGap) return reversed;
            } catch { }
            return direct;
        }

        /// <summary>
        /// The forward flag decides which pcurve end is compared with Vertex1. The result is the
        /// sum of the two 3d distances, or infinity when any input or vertex is missing.
        /// </summary>
        private static double StoredPCurveVertexGap(ICurve2D curve, Face face, Edge edge, bool forward) {
            if (curve == null || face?.Surface == null || edge?.Vertex1 == null || edge.Vertex2 == null)
                return double.PositiveInfinity;
            GeoPoint startPoint = face.Surface.PointAt(forward ? curve.StartPoint : curve.EndPoint);
            GeoPoint endPoint = face.Surface.PointAt(forward ? curve.EndPoint : curve.StartPoint);
            return (startPoint | edge.Vertex1.Position) + (endPoint | edge.Vertex2.Position);
        }

        /// <summary>
        /// Uses the primary face of each edge, which must differ, and takes the start and end
        /// vertices from the first edge as oriented on its face. The second face's pcurve direction
        /// is later derived by comparing the second edge's vertices with these.
        /// </summary>
        internal static bool TryCreateSharedIntersectionEdge(Edge first, Edge second, double precision, Action<string> trace, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            reason = null;
            if ((first == null) || (second == null)) { reason = "edge is null"; return false; }
            Face face1 = first.PrimaryFace;
            Face face2 = second.PrimaryFace;
            if ((face1 == null) || (face2 == null) || ReferenceEquals(face1, face2)) { reason = "invalid face pair"; return false; }
            if ((face1.Surface == null) || (face2.Surface == null)) { reason = "missing surface"; return false; }

            Vertex startVertex = first.StartVertex(face1);
            Vertex endVertex = first.EndVertex(face1);
            if ((startVertex == null) || (endVertex == null)) { reason = "missing vertices on first edge"; return false; }

            return TryCreateSharedIntersectionEdge(first, second, face1, face2, startVertex, endVertex, precision, trace, null, out sharedEdge, out reason);
        }

        /// <summary>
        /// The second face is given explicitly, and the override false makes its pcurve always run
        /// opposite to the boundary edge's direction on the first face.
        /// </summary>
        internal static bool TryCreateSharedIntersectionEdge(Edge boundaryEdge, Face firstFace, Face secondFace, double precision, Action<string> trace, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            reason = null;
            if (boundaryEdge == null) { reason = "boundary edge is null"; return false; }
            if ((firstFace == null) || (secondFace == null) || ReferenceEquals(firstFace, secondFace)) { reason = "invalid face pair"; return false; }
            if ((firstFace.Surface == null) || (secondFace.Surface == null)) { reason = "missing surface"; return false; }

            Vertex startVertex = boundaryEdge.StartVertex(firstFace);
            Vertex endVertex = boundaryEdge.EndVertex(firstFace);
            if ((startVertex == null) || (endVertex == null)) { reason = "missing vertices on boundary edge"; return false; }
            return TryCreateSharedIntersectionEdge(boundaryEdge, null, firstFace, secondFace, startVertex, endVertex, precision, trace, false, out sharedEdge, out reason);
        }

        /// <summary>
        /// Takes the larger of the two face-scaled tolerances. Both endpoints must lie within 50
        /// times it of both surfaces before the surfaces are intersected over their area extents,
        /// seeded with the endpoints. The first intersection curve that can be trimmed, rebuilt and
        /// matched to the vertices wins. Later curves are not compared.
        /// </summary>
        private static bool TryCreateSharedIntersectionEdge(Edge first, Edge second, Face face1, Face face2, Vertex startVertex, Vertex endVertex, double precision, Action<string> trace, bool? secondForwardOverride, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            reason = null;
            double tolerance = EdgeReplacementTolerance(face1, precision);
            tolerance = Math.Max(tolerance, EdgeReplacementTolerance(face2, precision));
            double ep = MaxEndpointSurfaceDistance(face1, face2, startVertex.Position, endVertex.Position);
            if (ep > tolerance * 50) { reason = "edge endpoints are not on both face surfaces maxEndpointSurfaceDistance=" + ep.ToString("R") + " tolerance=" + tolerance.ToString("R"); return false; }

            try {
                List<GeoPoint> endpoints = new List<GeoPoint> { startVertex.Position, endVertex.Position };
                // Besides the curves, this returns per-curve parameter ranges: one set for the 3d
                // curves and one set for each face's pcurves. These are read by row index in
                // TryCreateSharedIntersectionEdgeFromCurve.
                if (!Surfaces.Intersect(face1.Surface, face1.Area.GetExtent(), face2.Surface, face2.Area.GetExtent(), endpoints, out ICurve[] curves3D, out ICurve2D[] curves1, out ICurve2D[] curves2, out double[,] parameters3D, out double[,] parameters2Face1, out double[,] parameters2Face2, out _, out _, tolerance)) {
                    reason = "surface intersection failed";
                    return false;
                }

                for (int i = 0; i < curves3D.Length; i++) {
                    ICurve2D pcurve1 = curves1 != null && i < curves1.Length ? curves1[i] : null;
                    ICurve2D pcurve2 = curves2 != null && i < curves2.Length ? curves2[i] : null;
                    if (!TryCreateSharedIntersectionEdgeFromCurve(first, second, face1, face2, startVertex, endVertex, curves3D[i], pcurve1, pcurve2, parameters3D, parameters2Face1, parameters2Face2, i, tolerance, secondForwardOverride, out sharedEdge))
                        continue;
                    if (trace != null) trace("created shared intersection edge for " + face1.GetType().Name + "/" + face2.GetType().Name);
                    return true;
                }
            } catch (Exception ex) {
                reason = "surface intersection threw " + ex.GetType().Name + ": " + ex.Message;
                // The stack trace is folded onto one line so the reason stays a single trace
                // entry.
                if (!string.IsNullOrEmpty(ex.StackTrace)) reason += " stack=" + ex.StackTrace.Replace(Environment.NewLine, " | ");
                return false;
            }

            reason = "no usable trimmed intersection curve";
            return false;
        }

        /// <summary>
        /// Returns only the edge of the best clipped section candidate. Any boundary-split
        /// candidate is dropped.
        /// </summary>
        internal static bool TryCreateClippedSharedIntersectionEdge(Edge first, Edge second, double precision, Action<string> trace, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            if (TryCreateClippedSharedIntersectionCandidate(first, second, precision, trace, out BRepSectionEdgeCandidate candidate, out reason)) {
                sharedEdge = candidate.Edge;
                return true;
            }
            return false;
        }

        internal static bool TryCreateClippedSharedIntersectionCandidate(Edge first, Edge second, double precision, Action<string> trace,
            out BRepSectionEdgeCandidate best, out string reason)
        {
            return TryCreateClippedSharedIntersectionCandidate(first, second, precision, trace, out best, out _, out reason);
        }

        /// <summary>
        /// Section edges are built between the two primary faces, seeded with the start, middle and
        /// end points of both open edges. The lowest-scoring candidate that can replace both edges
        /// directly is chosen. Candidates that need a boundary split are ranked separately in
        /// boundarySplitBest, which is returned even when the method returns false.
        /// </summary>
        internal static bool TryCreateClippedSharedIntersectionCandidate(Edge first, Edge second, double precision, Action<string> trace,
            out BRepSectionEdgeCandidate best, out BRepSectionEdgeCandidate boundarySplitBest, out string reason)
        {
            best = null;
            boundarySplitBest = null;
            reason = null;
            if ((first == null) || (second == null)) { reason = "edge is null"; return false; }
            Face firstFace = first.PrimaryFace;
            Face secondFace = second.PrimaryFace;
            if ((firstFace == null) || (secondFace == null) || ReferenceEquals(firstFace, secondFace)) {
                reason = "invalid face pair"; return false; }

            double tolerance = Math.Max(EdgeReplacementTolerance(firstFace, precision), EdgeReplacementTolerance(secondFace, precision));
            // The coarser support-section tolerance is used only for the boundary-split fallback.
            // Direct replacement is judged with the face-scaled tolerance.
            double sectionTolerance = SupportSectionTolerance(firstFace, secondFace, precision);
            List<GeoPoint> seedPoints = CollectOpenPairSeedPoints(first, second);
            if (!BRepSectionPaveBuilder.TryCreateSectionEdges(firstFace, secondFace, tolerance, seedPoints, trace, out List<BRepSectionEdgeCandidate> candidates, out reason)) {
                reason = AddFacePairContext(reason, firstFace, secondFace);
                return false;
            }

            double bestScore = double.PositiveInfinity;
            double bestBoundarySplitScore = double.PositiveInfinity;
            for (int i = 0; i < candidates.Count; i++) {
                Edge candidate = candidates[i].Edge;
                if (candidate?.Curve3D == null) continue;
                if (!SectionEdgeCanReplaceOpenPair(candidates[i], first, second, tolerance, out double score, out string candidateReason)) {
                    if (BoundarySplitSectionCanTrimOpenPair(candidates[i], first, second, sectionTolerance, out double splitScore)) {
                        if (splitScore < bestBoundarySplitScore) {
                            bestBoundarySplitScore = splitScore;
                            boundarySplitBest = candidates[i];
                        }
                    }
                    if (trace != null) trace("clipped section candidate rejected: " + candidateReason);
                    continue;
                }
                if (score < bestScore) { bestScore = score; best = candidates[i]; }
            }
            if (best == null) { reason = AddFacePairContext("no clipped section edge can replace the open pair without splitting adjacent edges", firstFace, secondFace); return false; }
            reason = null;
            return true;
        }

        /// <summary>
        /// Needs at least two boundary paves on each face and a one-sided curve distance to both
        /// open edges within tolerance. The endpoint gap is capped at the tolerance in the score.
        /// For example, curve score 2e-4, endpoint gap 0.5 and tolerance 1e-3 give 1e-3, so distant
        /// endpoints cannot rank a split candidate worse than the tolerance.
        /// </summary>
        private static bool BoundarySplitSectionCanTrimOpenPair(BRepSectionEdgeCandidate sectionCandidate, Edge first, Edge second, double tolerance, out double score) {
            score = double.PositiveInfinity;
            Edge candidate = sectionCandidate?.Edge;
            if ((candidate?.Curve3D == null) || (first?.Curve3D == null) || (second?.Curve3D == null)) return false;
            if ((sectionCandidate.FirstBoundaryPaves?.Count ?? 0) < 2 || (sectionCandidate.SecondBoundaryPaves?.Count ?? 0) < 2) return false;
            double firstGap = MaxCurveToCurveDistance(candidate.Curve3D, first.Curve3D);
            double secondGap = MaxCurveToCurveDistance(candidate.Curve3D, second.Curve3D);
            double curveScore = Math.Max(firstGap, secondGap);
            if (curveScore > tolerance) return false;
            double endpointGap = CompatibleEndpointGap(candidate, first, second);
            score = Math.Max(curveScore, Math.Min(endpointGap, tolerance));
            return true;
        }

        /// <summary>
        /// Accepts only section candidates with at least two boundary paves on each face whose
        /// curves lie within the support-section tolerance of both open edges. Scoring is the same
        /// as for boundary-split candidates in the clipped search, and every rejection is traced
        /// with its pave counts.
        /// </summary>
        internal static bool TryCreateBoundarySplitIntersectionCandidate(Edge first, Edge second, double precision, Action<string> trace,
            out BRepSectionEdgeCandidate best, out string reason)
        {
            best = null;
            reason = null;
            if ((first == null) || (second == null)) { reason = "edge is null"; return false; }
            Face firstFace = first.PrimaryFace;
            Face secondFace = second.PrimaryFace;
            if ((firstFace == null) || (secondFace == null) || ReferenceEquals(firstFace, secondFace)) {
                reason = "invalid face pair"; return false; }

            double tolerance = Math.Max(EdgeReplacementTolerance(firstFace, precision), EdgeReplacementTolerance(secondFace, precision));
            double curveTolerance = SupportSectionTolerance(firstFace, secondFace, precision);
            List<GeoPoint> seedPoints = CollectOpenPairSeedPoints(first, second);
            if (!BRepSectionPaveBuilder.TryCreateSectionEdges(firstFace, secondFace, tolerance, seedPoints, trace, out List<BRepSectionEdgeCandidate> candidates, out reason)) {
                reason = AddFacePairContext(reason, firstFace, secondFace);
                return false;
            }

            double bestScore = double.PositiveInfinity;
            for (int i = 0; i < candidates.Count; i++) {
                Edge candidate = candidates[i].Edge;
                if (candidate?.Curve3D == null) continue;
                int firstPaveCount = candidates[i].FirstBoundaryPaves?.Count ?? 0;
                int secondPaveCount = candidates[i].SecondBoundaryPaves?.Count ?? 0;
                if (firstPaveCount < 2 || secondPaveCount < 2) {
                    if (trace != null) trace("boundary split section rejected: missing paves " + SectionBoundaryPaveSummary(candidates[i]));
                    continue;
                }
                double firstGap = MaxCurveToCurveDistance(candidate.Curve3D, first.Curve3D);
                double secondGap = MaxCurveToCurveDistance(candidate.Curve3D, second.Curve3D);
                double curveScore = Math.Max(firstGap, secondGap);
                if (curveScore > curveTolerance) {
                    if (trace != null) trace("boundary split section rejected: curve score=" + curveScore.ToString("R") + " tolerance=" + curveTolerance.ToString("R") + " " + SectionBoundaryPaveSummary(candidates[i]));
                    continue;
                }
                double endpointGap = CompatibleEndpointGap(candidate, first, second);
                double score = Math.Max(curveScore, Math.Min(endpointGap, curveTolerance));
                if (score < bestScore) { bestScore = score; best = candidates[i]; }
            }
            if (best == null) { reason = AddFacePairContext("no clipped section edge has enough boundary paves for split", firstFace, secondFace); return false; }
            if (trace != null) trace("boundary split section selected score=" + bestScore.ToString("R") + " tolerance=" + curveTolerance.ToString("R") + " " + SectionBoundaryPaveSummary(best));
            reason = null;
            return true;
        }

        /// <summary>
        /// Tries the support section candidates first. When none fits, it builds an averaged
        /// polyline through paired midpoints of the two open edges. A failure of both joins the two
        /// reasons.
        /// </summary>
        internal static bool TryCreateSupportSharedIntersectionEdge(Edge first, Edge second, double precision, Action<string> trace, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            if (TryCreateSupportSharedIntersectionCandidate(first, second, precision, trace, out BRepSectionEdgeCandidate candidate, out reason)) {
                if (trace != null) trace("support section selected paves=" + SectionBoundaryPaveSummary(candidate));
                sharedEdge = candidate.Edge;
                return true;
            }
            Face firstFace = first?.PrimaryFace;
            Face secondFace = second?.PrimaryFace;
            if (firstFace != null && secondFace != null && !ReferenceEquals(firstFace, secondFace)) {
                double tolerance = SupportSectionTolerance(firstFace, secondFace, precision);
                List<GeoPoint> midSeedPoints = CollectOpenPairMidSeedPoints(first, second, tolerance);
                if (TryCreateAveragedSupportSharedEdge(first, second, firstFace, secondFace, tolerance, midSeedPoints, trace, out sharedEdge, out string averageReason)) {
                    reason = null;
                    return true;
                }
                if (!string.IsNullOrEmpty(averageReason)) reason = (reason ?? "support section candidate failed") + ": " + averageReason;
            }
            return false;
        }

        /// <summary>
        /// Skips section construction and goes straight to the averaged polyline. The face pair's
        /// surface types are added to any failure reason.
        /// </summary>
        internal static bool TryCreateAveragedSupportSharedIntersectionEdge(Edge first, Edge second, double precision, Action<string> trace, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            reason = null;
            Face firstFace = first?.PrimaryFace;
            Face secondFace = second?.PrimaryFace;
            if (firstFace == null || secondFace == null || ReferenceEquals(firstFace, secondFace)) { reason = "invalid face pair"; return false; }
            double tolerance = SupportSectionTolerance(firstFace, secondFace, precision);
            List<GeoPoint> seedPoints = CollectOpenPairMidSeedPoints(first, second, tolerance);
            if (TryCreateAveragedSupportSharedEdge(first, second, firstFace, secondFace, tolerance, seedPoints, trace, out sharedEdge, out reason)) return true;
            reason = AddFacePairContext(reason, firstFace, secondFace);
            return false;
        }

        /// <summary>
        /// Uses support sections seeded with paired points along both open edges. It keeps the
        /// candidate with the lowest combined curve and endpoint score that passes
        /// SupportSectionEdgeCanReplaceOpenPair.
        /// </summary>
        internal static bool TryCreateSupportSharedIntersectionCandidate(Edge first, Edge second, double precision, Action<string> trace,
            out BRepSectionEdgeCandidate best, out string reason)
        {
            best = null;
            reason = null;
            if ((first == null) || (second == null)) { reason = "edge is null"; return false; }
            Face firstFace = first.PrimaryFace;
            Face secondFace = second.PrimaryFace;
            if ((firstFace == null) || (secondFace == null) || ReferenceEquals(firstFace, secondFace)) {
                reason = "invalid face pair"; return false; }

            double tolerance = SupportSectionTolerance(firstFace, secondFace, precision);
            List<GeoPoint> seedPoints = CollectOpenPairMidSeedPoints(first, second, tolerance);
            if (!BRepSectionPaveBuilder.TryCreateSupportSectionEdges(firstFace, secondFace, tolerance, seedPoints, trace, out List<BRepSectionEdgeCandidate> candidates, out reason)) {
                reason = AddFacePairContext(reason, firstFace, secondFace);
                return false;
            }

            double bestScore = double.PositiveInfinity;
            for (int i = 0; i < candidates.Count; i++) {
                if (!SupportSectionEdgeCanReplaceOpenPair(candidates[i], first, second, tolerance, out double score, out string candidateReason)) {
                    if (trace != null) trace("support section candidate rejected: " + candidateReason);
                    continue;
                }
                if (score < bestScore) { bestScore = score; best = candidates[i]; }
            }
            // The reason from section construction is included, so the trace shows both the
            // builder's outcome and the rejection.
            if (best == null) { reason = AddFacePairContext("no support section edge matches the open pair: " + reason, firstFace, secondFace); return false; }
            if (trace != null) trace("support section selected score=" + bestScore.ToString("R") + " tolerance=" + tolerance.ToString("R") + " " + SectionBoundaryPaveSummary(best));
            return true;
        }

        /// <summary>
        /// Builds a polyline through the seed points. It must stay within tolerance of both
        /// surfaces at five samples, and the seeds must be within tolerance of both open edges'
        /// curves. Both pcurves come from projection. The edge gets new vertices at the polyline
        /// ends and opposite forward flags on its two faces.
        /// </summary>
        private static bool TryCreateAveragedSupportSharedEdge(Edge first, Edge second, Face face1, Face face2, double tolerance, List<GeoPoint> seedPoints, Action<string> trace, out Edge sharedEdge, out string reason) {
            sharedEdge = null;
            reason = null;
            if (seedPoints == null || seedPoints.Count < 2) { reason = "not enough averaged support seeds"; return false; }
            GeoPoint[] points = seedPoints.ToArray();
            ICurve curve3D = null;
            try {
                Polyline polyline = Polyline.Construct();
                if (!polyline.TrySetPoints(points, false)) { reason = "averaged support polyline rejected"; return false; }
                curve3D = polyline;
            } catch (Exception ex) {
                reason = "averaged support curve failed: " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
            double firstGap = MaxCurveSurfaceDistance(face1, curve3D);
            double secondGap = MaxCurveSurfaceDistance(face2, curve3D);
            if (Math.Max(firstGap, secondGap) > tolerance) { reason = "averaged support curve is not close enough to both surfaces firstGap=" + firstGap.ToString("R") + " secondGap=" + secondGap.ToString("R") + " tolerance=" + tolerance.ToString("R"); return false; }
            double firstScore = MaxPointListToCurveDistance(points, first.Curve3D);
            double secondScore = MaxPointListToCurveDistance(points, second.Curve3D);
            if (Math.Max(firstScore, secondScore) > tolerance) { reason = "averaged support seeds are too far from open edges firstScore=" + firstScore.ToString("R") + " secondScore=" + secondScore.ToString("R") + " tolerance=" + tolerance.ToString("R"); return false; }
            ICurve2D pcurve1 = face1.Surface.GetProjectedCurve(curve3D, tolerance);
            ICurve2D pcurve2 = face2.Surface.GetProjectedCurve(curve3D, tolerance);
            if (pcurve1 == null || pcurve2 == null) { reason = "averaged support pcurve projection failed"; return false; }
            // The primary direction comes from the sign of the normal expression at the pcurve
            // starts against the curve's start direction.
            bool forward = IsForwardOnFirstFace(face1, face2, curve3D, pcurve1, pcurve2);
            sharedEdge = new Edge(null, curve3D);
            sharedEdge.SetVertices(new Vertex(curve3D.StartPoint), new Vertex(curve3D.EndPoint));
            sharedEdge.SetPrimary(face1, pcurve1, forward);
            sharedEdge.SetSecondary(face2, pcurve2, !forward);
            if (trace != null) trace("averaged support section selected firstScore=" + firstScore.ToString("R") + " secondScore=" + secondScore.ToString("R") + " firstGap=" + firstGap.ToString("R") + " secondGap=" + secondGap.ToString("R") + " tolerance=" + tolerance.ToString("R"));
            return true;
        }

        /// <summary>
        /// The result is the largest DistanceTo from any point to the curve. It is zero for an
        /// empty sequence, and infinite for null input or on any exception.
        /// </summary>
        private static double MaxPointListToCurveDistance(IEnumerable<GeoPoint> points, ICurve curve) {
            if (points == null || curve == null) return double.PositiveInfinity;
            double max = 0.0;
            foreach (GeoPoint point in points) {
                try { max = Math.Max(max, curve.DistanceTo(point)); }
                catch { return double.PositiveInfinity; }
            }
            return max;
        }

        /// <summary>
        /// Defaults to forward when any evaluation throws.
        /// </summary>
        private static bool IsForwardOnFirstFace(Face firstFace, Face secondFace, ICurve curve3D, ICurve2D curveOnFirst, ICurve2D curveOnSecond) {
            try {
                GeoVector normal1 = firstFace.Surface.GetNormal(curveOnFirst.StartPoint);
                GeoVector normal2 = secondFace.Surface.GetNormal(curveOnSecond.StartPoint);
                return (normal1 ^ normal2) * curve3D.StartDirection > 0.0;
            } catch { return true; }
        }

        /// <summary>
        /// Appends both surface type names, so traced failures say which surface combination
        /// failed.
        /// </summary>
        private static string AddFacePairContext(string reason, Face face1, Face face2) {
            string one = face1?.Surface == null ? "<null>" : face1.Surface.GetType().Name;
            string two = face2?.Surface == null ? "<null>" : face2.Surface.GetType().Name;
            return (reason ?? "failed") + " faces=" + one + "/" + two;
        }

        /// <summary>
        /// Up to six seeds: the start, middle and end of each open edge's 3d curve, with
        /// near-duplicates dropped. Two coincident edges, for example, give only three.
        /// </summary>
        private static List<GeoPoint> CollectOpenPairSeedPoints(Edge first, Edge second) {
            List<GeoPoint> points = new List<GeoPoint>();
            AddCurveSeedPoints(first?.Curve3D, points);
            AddCurveSeedPoints(second?.Curve3D, points);
            return points;
        }

        /// <summary>
        /// A point within 100 eps of any existing seed counts as a duplicate. Evaluation exceptions
        /// skip just that sample.
        /// </summary>
        private static void AddCurveSeedPoints(ICurve curve, List<GeoPoint> seedPoints) {
            if (curve == null || seedPoints == null) return;
            double[] parameters = new double[] { 0.0, 0.5, 1.0 };
            for (int i = 0; i < parameters.Length; i++) {
                try {
                    GeoPoint point = curve.PointAt(parameters[i]);
                    bool duplicate = false;
                    for (int j = 0; j < seedPoints.Count; j++) {
                        if ((seedPoints[j] | point) <= Precision.eps * 100) { duplicate = true; break; }
                    }
                    if (!duplicate) seedPoints.Add(point);
                } catch { }
            }
        }

        /// <summary>
        /// First decides whether the second curve runs opposite to the first, by comparing summed
        /// distances at five matched parameters. It then builds seeds from point pairs at t on the
        /// first curve and at t or 1 - t on the second. Seeds within max(0.1 of tolerance, 100 eps)
        /// of an earlier seed are dropped. With a missing curve, or fewer than two seeds, it falls
        /// back to the endpoint seeds.
        /// </summary>
        private static List<GeoPoint> CollectOpenPairMidSeedPoints(Edge first, Edge second, double tolerance) {
            List<GeoPoint> seedPoints = new List<GeoPoint>();
            if (first?.Curve3D == null || second?.Curve3D == null) return CollectOpenPairSeedPoints(first, second);

            bool secondReversed = false;
            try {
                double forward = 0.0;
                double reverse = 0.0;
                double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
                for (int i = 0; i < parameters.Length; i++) {
                    double firstParam = parameters[i];
                    GeoPoint firstPoint = first.Curve3D.PointAt(firstParam);
                    forward += firstPoint | second.Curve3D.PointAt(firstParam);
                    reverse += firstPoint | second.Curve3D.PointAt(1.0 - firstParam);
                }
                secondReversed = reverse < forward;
            } catch { }

            double[] parameterSample = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            double duplicateTol = Math.Max(tolerance * 0.1, Precision.eps * 100);
            for (int i = 0; i < parameterSample.Length; i++) {
                try {
                    double firstParam = parameterSample[i];
                    double secondParam = secondReversed ? 1.0 - firstParam : firstParam;
                    GeoPoint firstPoint = first.Curve3D.PointAt(firstParam);
                    GeoPoint secondPoint = second.Curve3D.PointAt(secondParam);
                    AddUniquePoint(seedPoints, new GeoPoint(firstPoint, secondPoint), duplicateTol);
                } catch { }
            }
            if (seedPoints.Count >= 2) return seedPoints;
            return CollectOpenPairSeedPoints(first, second);
        }

        private static void AddUniquePoint(List<GeoPoint> points, GeoPoint point, double tolerance) {
            if (points == null) return;
            for (int i = 0; i < points.Count; i++) {
                if ((points[i] | point) <= tolerance) return;
            }
            points.Add(point);
        }

        /// <summary>
        /// Reads this curve's rows from the parameter tables. Both pcurve ranges must exist and
        /// have non-zero spans, and the 3d range, if present, must too. The trimmed pcurves are
        /// rebuilt into a canonical 3d curve, oriented to the vertices, shifted into each face's
        /// domain and checked against the vertices. Only then is the edge created, reusing
        /// startVertex and endVertex and forward on the first face.
        /// </summary>
        private static bool TryCreateSharedIntersectionEdgeFromCurve(Edge first, Edge second, Face face1, Face face2, Vertex startVertex, Vertex endVertex, ICurve curve3D, ICurve2D curveOnFace1, ICurve2D curveOnFace2, double[,] parameters3D, double[,] parameters2DFace1, double[,] parameters2DFace2, int index, double tolerance, bool? secondForwardOverride, out Edge sharedEdge) {
            sharedEdge = null;
            if (curve3D == null || curveOnFace1 == null || curveOnFace2 == null) return false;

            bool has3dRange = TryGetParameterRange(parameters3D, index, out double first3d, out double last3d);
            bool has2d1Range = TryGetParameterRange(parameters2DFace1, index, out double first2d1, out double last2d1);
            bool has2d2Range = TryGetParameterRange(parameters2DFace2, index, out double first2d2, out double last2d2);
            if (!has2d1Range || !has2d2Range) return false;
            if (has3dRange && Math.Abs(last3d - first3d) <= Precision.eps) return false;
            if (Math.Abs(last2d1 - first2d1) <= Precision.eps || Math.Abs(last2d2 - first2d2) <= Precision.eps) return false;

            ICurve curveWorking = null;
            ICurve2D curve1;
            ICurve2D curve2;
            // A descending 3d range swaps the bounds of all three trims, so the pcurves follow the
            // same direction as the 3d curve.
            if (!has3dRange || first3d <= last3d) {
                if (has3dRange) {
                    curveWorking = curve3D.Clone();
                    curveWorking.Trim(first3d, last3d);
                }
                // ICurve2D.Trim returns a new curve here, while the 3d curve is cloned and trimmed
                // in place.
                curve1 = curveOnFace1.Trim(first2d1, last2d1);
                curve2 = curveOnFace2.Trim(first2d2, last2d2);
            } else {
                curveWorking = curve3D.Clone();
                curveWorking.Trim(last3d, first3d);
                curve1 = curveOnFace1.Trim(last2d1, first2d1);
                curve2 = curveOnFace2.Trim(last2d2, first2d2);
            }
            if (curve1 == null || curve2 == null) return false;

            // Keep only candidates that can be projected back to the pcurves: a trim that simply leaves the 3d geometry in place is not enough.
            double projectionTolerance = Math.Max(tolerance * 20, EdgeReplacementTolerance(face1, tolerance));
            projectionTolerance = Math.Max(projectionTolerance, EdgeReplacementTolerance(face2, tolerance));
            // The shared 3d curve and both pcurves are replaced by the canonical rebuild from the
            // trimmed pcurve pair. A pair that cannot be rebuilt within the projection tolerance
            // rejects this intersection curve.
            if (!TryBuildCanonicalCurveFromStoredPCurves(face1, curve1, face2, curve2, projectionTolerance,
                out ICurve rebuilt, out ICurve2D canonical1, out ICurve2D canonical2, out string rebuildReason))
                return false;
            curveWorking = rebuilt;
            curve1 = canonical1;
            curve2 = canonical2;
            if (curveWorking == null) return false;

            double direct = (curveWorking.StartPoint | startVertex.Position) + (curveWorking.EndPoint | endVertex.Position);
            double reverse = (curveWorking.StartPoint | endVertex.Position) + (curveWorking.EndPoint | startVertex.Position);
            // Flips the curve when the swapped vertex pairing is strictly better. Afterwards
            // direct holds the better endpoint sum.
            if (reverse < direct) {
                curveWorking.Reverse();
                if (curveWorking is InterpolatedDualSurfaceCurve rebuiltDual) {
                    curve1 = rebuiltDual.CurveOnSurface1;
                    curve2 = rebuiltDual.CurveOnSurface2;
                } else {
                    curve1.Reverse();
                    curve2.Reverse();
                }
                direct = reverse;
            }
            // The summed endpoint distances must be within 20 times the tolerance. For example, a
            // tolerance of 1e-5 allows 2e-4 in total.
            if (direct > tolerance * 20) return false;

            try { SurfaceHelper.AdjustPeriodic(face1.Surface, face1.Domain, curve1); } catch { }
            try { SurfaceHelper.AdjustPeriodic(face2.Surface, face2.Domain, curve2); } catch { }

            if (!PcurveMatchesVertices(face1, curve1, startVertex, endVertex, tolerance)) return false;

            // Without an override, the second edge's vertex order on face2 decides the direction.
            // When the second face runs backward, its pcurve is reversed and checked from
            // endVertex to startVertex.
            bool secondForward = secondForwardOverride ?? IsSecondFaceForward(second, face2, startVertex, endVertex);
            if (!secondForward) curve2.Reverse();
            if (!PcurveMatchesVertices(face2, curve2, secondForward ? startVertex : endVertex, secondForward ? endVertex : startVertex, tolerance)) return false;

            sharedEdge = new Edge(null, curveWorking);
            sharedEdge.SetVertices(startVertex, endVertex);
            sharedEdge.SetPrimary(face1, curve1, true);
            sharedEdge.SetSecondary(face2, curve2, secondForward);
            return true;
        }

        /// <summary>
        /// Also rejects double.MinValue and double.MaxValue, because TryGetParameterRange uses
        /// MinValue to mark a missing bound.
        /// </summary>
        private static bool IsFiniteParameter(double parameter) {
            return !double.IsNaN(parameter) && !double.IsInfinity(parameter) && parameter != double.MinValue && parameter != double.MaxValue;
        }

        /// <summary>
        /// Row index of the table holds [from, to]. Missing tables, too few rows or columns, or
        /// non-finite bounds return false.
        /// </summary>
        private static bool TryGetParameterRange(double[,] parameters, int index, out double from, out double to) {
            from = double.MinValue;
            to = double.MinValue;
            if (parameters == null || index < 0) return false;
            if (parameters.GetLength(0) <= index || parameters.GetLength(1) < 2) return false;
            from = parameters[index, 0];
            to = parameters[index, 1];
            return IsFiniteParameter(from) && IsFiniteParameter(to);
        }

        /// <summary>
        /// Missing vertices on the second face give false, which reverses the second pcurve.
        /// </summary>
        private static bool IsSecondFaceForward(Edge second, Face face2, Vertex startVertex, Vertex endVertex) {
            Vertex secondStart = second.StartVertex(face2);
            Vertex secondEnd = second.EndVertex(face2);
            if ((secondStart == null) || (secondEnd == null)) return false;
            double direct = (secondStart.Position | startVertex.Position) + (secondEnd.Position | endVertex.Position);
            double reverse = (secondStart.Position | endVertex.Position) + (secondEnd.Position | startVertex.Position);
            return direct <= reverse;
        }

        /// <summary>
        /// Both mapped pcurve ends must lie within 20 times the tolerance of their vertices.
        /// Exceptions count as a mismatch.
        /// </summary>
        private static bool PcurveMatchesVertices(Face face, ICurve2D curve, Vertex startVertex, Vertex endVertex, double tolerance) {
            if ((face == null) || (curve == null) || (startVertex == null) || (endVertex == null)) return false;
            try {
                double ds = face.Surface.PointAt(curve.StartPoint) | startVertex.Position;
                double de = face.Surface.PointAt(curve.EndPoint) | endVertex.Position;
                return (ds <= tolerance * 20) && (de <= tolerance * 20);
            } catch { return false; }
        }

        /// <summary>
        /// The section curve must lie within 50 times the tolerance of both open edges, one-sided
        /// at five samples. Its endpoints must match both edges within max(2 times the tolerance,
        /// 1e-5). The score is the larger of the curve score and the endpoint gap.
        /// </summary>
        private static bool SectionEdgeCanReplaceOpenPair(BRepSectionEdgeCandidate sectionCandidate, Edge first, Edge second, double tolerance, out double score, out string reason) {
            score = double.PositiveInfinity;
            reason = null;
            Edge candidate = sectionCandidate?.Edge;
            if ((candidate?.Curve3D == null) || (first?.Curve3D == null) || (second?.Curve3D == null)) { reason = "missing curve"; return false; }

            double firstGap = MaxCurveToCurveDistance(candidate.Curve3D, first.Curve3D);
            double secondGap = MaxCurveToCurveDistance(candidate.Curve3D, second.Curve3D);
            score = Math.Max(firstGap, secondGap);
            if (score > tolerance * 50) {
                reason = "section curve does not match both open edge curves score=" + score.ToString("R") + " tolerance=" + tolerance.ToString("R");
                return false;
            }

            double endpointGap = CompatibleEndpointGap(candidate, first, second);
            // A section edge whose endpoints lie in the middle of an existing edge would
            // require splitting that edge; reject such candidates here.
            if (endpointGap > Math.Max(tolerance * 2, 1e-5)) {
                reason = "section endpoints require adjacent edge split endpointGap=" + endpointGap.ToString("R") + " tolerance=" + tolerance.ToString("R") + " " + SectionBoundaryPaveSummary(sectionCandidate);
                return false;
            }
            score = Math.Max(score, endpointGap);
            return true;
        }

        /// <summary>
        /// Reports the number of boundary paves on each face, using zero for a missing list.
        /// </summary>
        private static string SectionBoundaryPaveSummary(BRepSectionEdgeCandidate candidate) {
            if (candidate == null) return "paves=<null>";
            return "firstPaves=" + (candidate.FirstBoundaryPaves?.Count ?? 0) + " secondPaves=" + (candidate.SecondBoundaryPaves?.Count ?? 0);
        }

        /// <summary>
        /// Stricter than SectionEdgeCanReplaceOpenPair: the curve score must be within the
        /// tolerance itself and the endpoint gap within twice it. The score is set before the
        /// checks, so rejected candidates still report it.
        /// </summary>
        private static bool SupportSectionEdgeCanReplaceOpenPair(BRepSectionEdgeCandidate sectionCandidate, Edge first, Edge second, double tolerance, out double score, out string reason) {
            score = double.PositiveInfinity;
            reason = null;
            Edge candidate = sectionCandidate?.Edge;
            if ((candidate?.Curve3D == null) || (first?.Curve3D == null) || (second?.Curve3D == null)) { reason = "missing curve"; return false; }

            double firstGap = MaxCurveToCurveDistance(candidate.Curve3D, first.Curve3D);
            double secondGap = MaxCurveToCurveDistance(candidate.Curve3D, second.Curve3D);
            double curveScore = Math.Max(firstGap, secondGap);
            double endpointGap = CompatibleEndpointGap(candidate, first, second);
            score = Math.Max(curveScore, endpointGap);
            if (curveScore > tolerance) {
                reason = "support section curve is too far from open edges score=" + curveScore.ToString("R") + " tolerance=" + tolerance.ToString("R");
                return false;
            }
            if (endpointGap > tolerance * 2) {
                reason = "support section endpoints are not compatible endpointGap=" + endpointGap.ToString("R") + " tolerance=" + tolerance.ToString("R") + " " + SectionBoundaryPaveSummary(sectionCandidate);
                return false;
            }
            return true;
        }

        /// <summary>
        /// For each open edge, takes the better of direct and reversed endpoint matching, then the
        /// worse of the two edges. For example, gaps of 0.1 direct and 0.001 reversed for the first
        /// edge, and 0.002 for the second, give 0.002.
        /// </summary>
        private static double CompatibleEndpointGap(Edge candidate, Edge first, Edge second) {
            double firstDirect = EndpointGap(candidate, first, false);
            double firstReverse = EndpointGap(candidate, first, true);
            double secondDirect = EndpointGap(candidate, second, false);
            double secondReverse = EndpointGap(candidate, second, true);
            return Math.Max(Math.Min(firstDirect, firstReverse), Math.Min(secondDirect, secondReverse));
        }

        /// <summary>
        /// The larger of the two endpoint distances, pairing start with start or start with end
        /// depending on reverse.
        /// </summary>
        private static double EndpointGap(Edge candidate, Edge other, bool reverse) {
            if (candidate?.Curve3D == null || other?.Curve3D == null) return double.PositiveInfinity;
            if (!reverse) return Math.Max(candidate.Curve3D.StartPoint | other.Curve3D.StartPoint, candidate.Curve3D.EndPoint | other.Curve3D.EndPoint);
            return Math.Max(candidate.Curve3D.StartPoint | other.Curve3D.EndPoint, candidate.Curve3D.EndPoint | other.Curve3D.StartPoint);
        }

        /// <summary>
        /// One-sided: only points of the first curve are measured against the second. A short curve
        /// lying on a longer one scores near zero, while the reverse comparison would not.
        /// </summary>
        private static double MaxCurveToCurveDistance(ICurve first, ICurve second) {
            if (first == null || second == null) return double.PositiveInfinity;
            double max = 0.0;
            double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            for (int i = 0; i < parameters.Length; i++) {
                try {
                    GeoPoint point = first.PointAt(parameters[i]);
                    double distance = second.DistanceTo(point);
                    if (distance > max) max = distance;
                } catch { return double.PositiveInfinity; }
            }
            return max;
        }

        /// <summary>
        /// The endpoint pairing decides reversed, and the better endpoint sum must be within twice
        /// the tolerance. Then at five matched parameters each curve's sample must lie within
        /// tolerance of the other curve. maxDistance reports the worst distance seen, or the
        /// endpoint sum when that check fails first.
        /// </summary>
        private static bool SameTrimmedCurve(ICurve first, ICurve second, double tolerance, out bool reversed, out double maxDistance) {
            reversed = false;
            maxDistance = double.PositiveInfinity;
            if ((first == null) || (second == null)) return false;
            double direct;
            double opposite;
            try {
                direct = (first.StartPoint | second.StartPoint) + (first.EndPoint | second.EndPoint);
                opposite = (first.StartPoint | second.EndPoint) + (first.EndPoint | second.StartPoint);
            } catch { return false; }
            reversed = opposite < direct;
            maxDistance = Math.Min(direct, opposite);
            if (maxDistance > tolerance * 2) return false;

            double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            maxDistance = 0.0;
            for (int i = 0; i < parameters.Length; i++) {
                double p = parameters[i];
                double op = reversed ? 1.0 - p : p;
                try {
                    GeoPoint firstPoint = first.PointAt(p);
                    GeoPoint secondPoint = second.PointAt(op);
                    double dSecond = second.DistanceTo(firstPoint);
                    double dFirst = first.DistanceTo(secondPoint);
                    maxDistance = Math.Max(maxDistance, Math.Max(dSecond, dFirst));
                    if (dSecond > tolerance || dFirst > tolerance) return false;
                } catch { maxDistance = double.PositiveInfinity; return false; }
            }
            return true;
        }

        /// <summary>
        /// Starts from max(fixed floor, precision) and clamps it into [1e-8, 1e-6] times the face's
        /// extent size. For example, size 100 gives [1e-6, 1e-4], so a precision of 1e-3 becomes
        /// 1e-4. A null face or an extent error leaves the unscaled value.
        /// </summary>
        private static double EdgeReplacementTolerance(Face face, double precision) {
            double tol = Math.Max(Precision.eps * 1000, precision);
            try {
                BoundingCube extent = face.GetExtent(0.0);
            if (!extent.IsEmpty) {
                tol = Math.Max(tol, extent.Size * 1e-8);
                tol = Math.Min(tol, extent.Size * 1e-6);
            }
            } catch { }
            return tol;
        }

        /// <summary>
        /// Uses the combined extent of both faces, at least 1. The result is max(250 times the
        /// precision, 5e-4 times the size), floored at a fixed minimum and capped at 2e-3 times the
        /// size. For example, size 200 and precision 1e-6 give 0.1.
        /// </summary>
        private static double SupportSectionTolerance(Face face1, Face face2, double precision) {
            double size = 1.0;
            try {
                BoundingCube extent = BoundingCube.EmptyBoundingCube;
                if (face1 != null) extent.MinMax(face1.GetExtent(0.0));
                if (face2 != null) extent.MinMax(face2.GetExtent(0.0));
                if (!extent.IsEmpty) size = Math.Max(extent.Size, 1.0);
            } catch { }
            double tol = Math.Max(precision * 250, size * 0.0005);
            return Math.Min(Math.Max(tol, Precision.eps * 1000), size * 0.002);
        }

        /// <summary>
        /// The worst distance of either endpoint from either surface. Any exception makes it
        /// infinite, which fails the caller's check.
        /// </summary>
        private static double MaxEndpointSurfaceDistance(Face face1, Face face2, GeoPoint start, GeoPoint end) {
            double max = 0.0;
            try {
                max = Math.Max(max, face1.Surface.GetDistance(start));
                max = Math.Max(max, face1.Surface.GetDistance(end));
                max = Math.Max(max, face2.Surface.GetDistance(start));
                max = Math.Max(max, face2.Surface.GetDistance(end));
            } catch { return double.PositiveInfinity; }
            return max;
        }

        /// <summary>
        /// Measures five samples of the curve against the surface. Unlike most helpers here,
        /// exceptions from GetDistance or PointAt are not caught.
        /// </summary>
        private static double MaxCurveSurfaceDistance(Face face, ICurve curve) {
            if ((face == null) || (face.Surface == null) || (curve == null)) return double.PositiveInfinity;
            double[] parameters = new double[] { 0.0, 0.25, 0.5, 0.75, 1.0 };
            double max = 0.0;
            for (int i = 0; i < parameters.Length; i++) {
                double distance = face.Surface.GetDistance(curve.PointAt(parameters[i]));
                if (distance > max) max = distance;
            }
            return max;
        }

        /// <summary>
        /// Rebuilds face-local wires for every face from its edges. Each face must yield one outer
        /// loop plus one loop per hole, and those loops must classify into exactly one region.
        /// Errors are collected for all faces rather than stopping at the first, and the result is
        /// the report's IsValid.
        /// </summary>
        private static bool ValidateShellWireLoops(Shell shell, double precision, out BRepFaceLoopValidationReport report) {
            report = new BRepFaceLoopValidationReport();
            if (shell?.Faces == null) {
                report.Error("shell has no faces");
                return false;
            }
            for (int faceIndex = 0; faceIndex < shell.Faces.Length; faceIndex++) {
                Face face = shell.Faces[faceIndex];
                if (!BRepWireBuilder2D.TryBuildFaceLoops(face, face?.AllEdges, precision, out List<BRepWire2DLoop> loops, out BRepFaceLoopValidationReport wireReport)) {
                    report.Error("face[" + faceIndex + "] cannot rebuild face-local wires: " + wireReport);
                    continue;
                }
                int expectedLoops = 1 + Math.Max(0, face.HoleCount);
                if (loops.Count != expectedLoops)
                    report.Error("face[" + faceIndex + "] wire loop count mismatch rebuilt=" + loops.Count + " expected=" + expectedLoops);
                if (!BRepWireBuilder2D.TryClassifySimpleRegions(loops, precision, out List<BRepFaceRegion2D> regions, out BRepFaceLoopValidationReport regionReport, face)) {
                    report.Error("face[" + faceIndex + "] cannot classify face-local regions: " + regionReport);
                    continue;
                }
                if (regions.Count != 1)
                    report.Error("face[" + faceIndex + "] unexpected region count=" + regions.Count);
            }
            return report.IsValid;
        }

        /// <summary>
        /// Writes a summary line and at most the first 12 messages, then the number left out. A
        /// null trace or report writes nothing.
        /// </summary>
        private static void TraceReport(Action<string> trace, string context, string title, BRepFaceLoopValidationReport report) {
            if (trace == null || report == null) return;
            trace(context + ": " + title + ": " + report.ErrorCount + " errors, " + report.WarningCount + " warnings");
            int maxMessages = Math.Min(report.Messages.Count, 12);
            for (int i = 0; i < maxMessages; i++) trace("  " + report.Messages[i]);
            if (report.Messages.Count > maxMessages) trace("  ... " + (report.Messages.Count - maxMessages) + " more");
        }
    }
}
