/*
 * Provides geometric helpers for rounding edges and corners of a boundary representation. It
 * builds transition surfaces between fillet sections, measures sampled deviations between curves
 * and surfaces, orders open edges into closed rings, and locates end planes and rounded cylinders
 * at an edge endpoint. It also reattaches unchanged faces to replacement boundaries and selects a
 * valid sewn shell. Both transition builders sample exact sections through
 * IxviToTransitionSectionAndResidual, reject when the sampled residual exceeds a.tolerance, and
 * return a NurbsSurface that is cubic across the transition. The endpoint helpers share an
 * ExistingEndpointRebuild_r passed by ref, which carries the rounded edge, its corners and inward
 * directions, the tolerances and the tracing switch. A candidate shell is accepted only when it is
 * closed, consistent and shares each of four expected transition boundaries.
 */
using System.Collections.Generic;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin;

/// Helpers for rounding edges and corners of a B-rep.
public partial class BRepOperation : OctTree<BRepItem>
{
    /// <summary>
    /// Pole grid of a transition patch in which each row is a cubic Bezier of four columns. Because
    /// the field is an array, a copy of this struct refers to the same grid, so fitting through the
    /// copy changes the caller's array as well.
    /// </summary>
    private struct SmoothTransitionPoles_d
    {
        /// <summary>
        /// Indexed [row, column]. Columns 0 and 3 are the fixed ends of a row, and columns 1 and 2
        /// are its inner poles.
        /// </summary>
        public GeoPoint[,] poles;
    }

    /// <summary>
    /// Names the replacement face and the replacement boundary edge that IxviToReplaceVertex must
    /// leave untouched while it moves vertices.
    /// </summary>
    private struct BoundaryReuse_r
    {
        public Face bestFace;
        public Edge bestBoundary;
    }

    /// Fits the two inner poles of one cubic Bezier row against a support face
    /// by least squares while keeping the end poles fixed.
    private static bool IxviToFitTransitionInterior(int poleIndex, Face support, ref SmoothTransitionPoles_d a)
    {
        // Without a support surface nothing can be projected, so the row is reported as not
        // fitted.
        if (support?.Surface == null) return false;
        // Four passes are made. Each pass projects the current curve onto the surface, so the
        // targets move as the inner poles move, and repeating the pass lets the fit settle.
        for (int iteration = 0; iteration < 4; iteration++)
        {
            GeoPoint P0 = a.poles[poleIndex, 0], P1 = a.poles[poleIndex, 1], P2 = a.poles[poleIndex, 2], P3 = a.poles[poleIndex, 3];
            double a00 = 0.0, a01 = 0.0, a11 = 0.0;
            GeoVector rhs1 = GeoVector.NullVector, rhs2 = GeoVector.NullVector;
            const int samples = 31;
            // Samples t = 1/31 up to 30/31. The ends are skipped because there the curve equals
            // the fixed poles P0 and P3.
            for (int k = 1; k < samples; k++)
            {
                double t = k / (double)samples;
                double omt = 1.0 - t;
                // These are the cubic Bernstein weights; at t = 0.5 they are 0.125, 0.375, 0.375
                // and 0.125.
                double B0 = omt * omt * omt, B1 = 3.0 * omt * omt * t, B2 = 3.0 * omt * t * t, B3 = t * t * t;
                GeoPoint curve = GeoPoint.Origin + B0 * (P0 - GeoPoint.Origin) + B1 * (P1 - GeoPoint.Origin) + B2 * (P2 - GeoPoint.Origin) + B3 * (P3 - GeoPoint.Origin);
                GeoPoint support3D;
                // The target is the surface point reached by mapping the curve point to surface
                // parameters and back. Any exception from the surface ends the fit with false.
                try { support3D = support.Surface.PointAt(support.Surface.PositionOf(curve)); } catch { return false; }
                // The residual is the target minus the contribution of the fixed end poles, so it
                // must be matched by B1·P1 + B2·P2 alone.
                GeoVector residual = support3D - GeoPoint.Origin - B0 * (P0 - GeoPoint.Origin) - B3 * (P3 - GeoPoint.Origin);
                // Accumulates the 2×2 normal equations [a00 a01; a01 a11]·[P1; P2] = [rhs1; rhs2].
                // The matrix is scalar, so each coordinate is solved with the same coefficients.
                a00 += B1 * B1; a01 += B1 * B2; a11 += B2 * B2;
                rhs1 += B1 * residual; rhs2 += B2 * residual;
            }
            // A determinant near zero means the B1 and B2 samples are almost proportional. In that
            // case the fit is refused rather than divided by it.
            double det = a00 * a11 - a01 * a01;
            if (!(System.Math.Abs(det) > Precision.eps)) return false;
            // Solves the 2×2 system by Cramer's rule on the vector right-hand sides. The new poles
            // are stored at once and serve as P1 and P2 in the next pass.
            a.poles[poleIndex, 1] = GeoPoint.Origin + ((a11 * rhs1 - a01 * rhs2) / det);
            a.poles[poleIndex, 2] = GeoPoint.Origin + ((a00 * rhs2 - a01 * rhs1) / det);
        }
        return true;
    }
    /// <summary>
    /// Rows of the result come from an interpolating spline through column 3 of exact sections, and
    /// the other columns are derived from the support data. Any failed check returns null, and the
    /// reason is traced when a.trace is set.
    /// </summary>
    private static NurbsSurface IxviToSmoothTransition(int sampleCount, ref VertexChamferSupport_d a)
    {
        // At least four intervals, which means five samples, are required before the cubic
        // interpolation below.
        if (sampleCount < 4) return null;
        var samples = new GeoPoint[sampleCount + 1];
        double maxResidual = 0.0;
        for (int i = 0; i <= sampleCount; i++)
        {
            // Parameters are uniform on 0..1; for example, sampleCount 4 gives 0, 0.25, 0.5, 0.75
            // and 1.
            double parameter = i / (double)sampleCount;
            if (!IxviToTransitionSectionAndResidual(
                parameter, out var section, out double residual, ref a)) return null;
            // Only the last point of each section is interpolated. The other section points are
            // recomputed per pole further down.
            samples[i] = section[3];
            maxResidual = System.Math.Max(maxResidual, residual);
        }
        // NaN fails IsFinite, so a NaN residual is rejected as well.
        if (!double.IsFinite(maxResidual) || maxResidual > a.tolerance) return null;
        BSpline spline = BSpline.Construct();
        // Interpolates the upper samples with a cubic spline; a failure is traced and rejects the
        // transition.
        if (!spline.ThroughPoints(samples, 3, false))
        {
            a.trace?.Invoke("two-end smooth transition rejected: upper interpolation samples=" + sampleCount);
            return null;
        }
        spline.GetData(out int degree, out GeoPoint[] poles, out double[] weights, out double[] knots, out int[] multiplicities);
        // Guards each array that the construction below indexes: there must be one weight per pole
        // and one multiplicity per distinct knot.
        if (poles == null || poles.Length < degree + 1 || weights == null || weights.Length != poles.Length || knots == null || knots.Length < 2 || multiplicities == null || multiplicities.Length != knots.Length)
        {
            a.trace?.Invoke("two-end smooth transition rejected: invalid spline data samples=" + sampleCount);
            return null;
        }
        var knotVector = new List<double>();
        // Expands the distinct knots by their multiplicities into a flat vector for the Greville
        // averages. For example, knots 0, 0.5, 1 with multiplicities 4, 1, 4 give
        // 0,0,0,0,0.5,1,1,1,1.
        for (int k = 0; k < knots.Length; k++)
            for (int m = 0; m < multiplicities[k]; m++) knotVector.Add(knots[k]);
        // A B-spline with n poles of degree p needs n + p + 1 knots; for the example above that is
        // 5 + 3 + 1 = 9.
        if (knotVector.Count != poles.Length + degree + 1)
        {
            a.trace?.Invoke("two-end smooth transition rejected: knot count samples=" + sampleCount);
            return null;
        }
        double parameterMin = knots[0], parameterMax = knots[knots.Length - 1], parameterSpan = parameterMax - parameterMin;
        if (!(parameterSpan > Precision.eps))
        {
            a.trace?.Invoke("two-end smooth transition rejected: parameter span samples=" + sampleCount);
            return null;
        }

        var poles2 = new GeoPoint[poles.Length, 4];
        var weights2 = new double[poles.Length, 4];
        for (int index = 0; index < poles.Length; index++)
        {
            double greville = 0.0;
            // Computes the Greville abscissa of a pole: the mean of knots index+1 to index+degree.
            // With the example vector, pole 0 gives 0, pole 2 gives (0+0.5+1)/3 = 0.5, and pole 4
            // gives 1.
            for (int d = 1; d <= degree; d++) greville += knotVector[index + d];
            greville /= degree;
            // Maps the abscissa to 0..1 relative to the spline's own range and clamps it against
            // rounding, so it can be used as a section parameter.
            double target = (greville - parameterMin) / parameterSpan;
            target = System.Math.Max(0.0, System.Math.Min(1.0, target));
            if (!IxviToTransitionSectionAndResidual(
                target, out var exact, out _, ref a))
            {
                a.trace?.Invoke("two-end smooth transition rejected: pole field samples=" + sampleCount + " pole=" + index);
                return null;
            }
            // The direction from section point 2 to section point 3 places column 2, so the row
            // arrives at column 3 with that tangent.
            GeoVector curveDerivative = exact[3] - exact[2];
            poles2[index, 3] = poles[index];
            poles2[index, 2] = poles[index] - curveDerivative;
            // Column 0 lies transitionLength back along outward from the spline pole. Column 1
            // lies one third of that length from column 0 toward the pole, so the row starts along
            // outward.
            poles2[index, 0] = poles[index] - a.transitionLength * a.outward;
            poles2[index, 1] = poles2[index, 0] + (a.transitionLength / 3.0) * a.outward;
            // Every column of a row takes the spline pole's weight, so all rows share the spline's
            // rational weighting.
            for (int component = 0; component < 4; component++)
                weights2[index, component] = weights[index];
        }
        // transition.poles is the same array as poles2, so the fits below refine the first and
        // last rows of poles2 in place.
        var transition = new SmoothTransitionPoles_d { poles = poles2 };
        // Only the two boundary rows are fitted, each against its own support face. Interior rows
        // keep the inner poles constructed above.
        if (!IxviToFitTransitionInterior(0, a.firstSupport, ref transition) ||
            !IxviToFitTransitionInterior(poles.Length - 1, a.secondSupport, ref transition))
        {
            a.trace?.Invoke("two-end smooth transition rejected: support-side fit samples=" + sampleCount);
            return null;
        }
        // The U direction reuses the spline's knots, multiplicities and degree. The V direction is
        // a single cubic Bezier span on 0..1 with multiplicity 4 at both ends.
        return new NurbsSurface(poles2, weights2, knots, new double[] { 0, 1 },
            multiplicities, new int[] { 4, 4 }, degree, 3, false, false);
    }

    /// Builds a piecewise cubic patch through exact transition sections; the
    /// inner poles of every interval come from finite-difference derivatives.
    private static NurbsSurface IxviToPiecewiseTransition(int intervalCount, ref VertexChamferSupport_d a)
    {
        // Holds four point lists, one per section column, with one entry per knot.
        var sections = new GeoPoint[4][];
        var derivatives = new GeoVector[4][];
        for (int c = 0; c < 4; c++)
        {
            sections[c] = new GeoPoint[intervalCount + 1];
            derivatives[c] = new GeoVector[intervalCount + 1];
        }
        double maxResidual = 0.0;
        // Sections are taken at the uniform knots i / intervalCount and later become the
        // interpolated pole rows.
        for (int i = 0; i <= intervalCount; i++)
        {
            double parameter = i / (double)intervalCount;
            if (!IxviToTransitionSectionAndResidual(parameter, out var section, out double residual, ref a)) return null;
            maxResidual = System.Math.Max(maxResidual, residual);
            for (int c = 0; c < 4; c++) sections[c][i] = section[c];
        }
        if (!double.IsFinite(maxResidual) || maxResidual > a.tolerance) return null;

        // Sets the central-difference step to at most 1e-4 and at most one eighth of an interval;
        // for example, intervalCount 4 gives min(1e-4, 0.03125) = 1e-4.
        double difference = System.Math.Min(0.0001, 0.125 / intervalCount);
        for (int i = 0; i <= intervalCount; i++)
        {
            double parameter = i / (double)intervalCount;
            // At 0 and 1 the step is clamped to the range, which makes the difference one-sided
            // there. The inverse below divides by the actual width, so the derivative keeps its
            // scale.
            double start = System.Math.Max(0.0, parameter - difference);
            double end = System.Math.Min(1.0, parameter + difference);
            if (!(end > start) ||
                !IxviToTransitionSectionAndResidual(start, out var before, out _, ref a) ||
                !IxviToTransitionSectionAndResidual(end, out var after, out _, ref a)) return null;
            // The inverse is taken of end - start, which is the actual width after clamping.
            double inverse = 1.0 / (end - start);
            for (int c = 0; c < 4; c++) derivatives[c][i] = inverse * (after[c] - before[c]);
        }

        // Converts Hermite data to Bezier form. Each interval uses four pole rows and shares its
        // end rows with its neighbours, so n intervals give 3n + 1 rows; for example, 2 intervals
        // give 7.
        int poleCountV = 3 * intervalCount + 1;
        var poles = new GeoPoint[poleCountV, 4];
        var knotsV = new double[intervalCount + 1];
        var multiplicitiesV = new int[intervalCount + 1];
        for (int i = 0; i <= intervalCount; i++)
        {
            knotsV[i] = i / (double)intervalCount;
            // End multiplicity 4 clamps the ends, and interior multiplicity 3 makes each interval
            // its own cubic span joined at a section point. The total is 8 + 3(n−1) = 3n + 5,
            // which equals rows + degree + 1.
            multiplicitiesV[i] = i == 0 || i == intervalCount ? 4 : 3;
        }
        for (int interval = 0; interval < intervalCount; interval++)
        {
            // This is the interval width in the 0..1 parameter. Derivatives are per unit of that
            // parameter, so the inner poles are offset by h/3 as in the cubic Hermite form; h =
            // 0.5, for example, moves them by one sixth of the derivative.
            double h = knotsV[interval + 1] - knotsV[interval];
            int row = 3 * interval;
            for (int c = 0; c < 4; c++)
            {
                poles[row, c] = sections[c][interval];
                // Neighbouring intervals use the same derivative at a shared knot, so the spans
                // meet with matching tangents.
                poles[row + 1, c] = sections[c][interval] + (h / 3.0) * derivatives[c][interval];
                poles[row + 2, c] = sections[c][interval + 1] - (h / 3.0) * derivatives[c][interval + 1];
                poles[row + 3, c] = sections[c][interval + 1];
            }
        }
        // Weights are passed as null, both directions are cubic, and V is a single span on 0..1.
        return new NurbsSurface(poles, null, knotsV, new double[] { 0.0, 1.0 },
            multiplicitiesV, new int[] { 4, 4 }, 3, 3, false, false);
    }
    /// <summary>
    /// Computes a two-sided sampled deviation: the largest distance from points of each curve to
    /// the other curve at the seven listed positions. Null input or any exception yields
    /// double.MaxValue, so any finite tolerance test rejects.
    /// </summary>
    internal static double IxviToMaximumCurveCurveDistance(ICurve first, ICurve second)
    {
        if (first == null || second == null) return double.MaxValue;
        try
        {
            double value = 0.0;
            double[] positions = { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
            for (int i = 0; i < positions.Length; i++)
            {
                value = System.Math.Max(value, first.DistanceTo(second.PointAt(positions[i])));
                value = System.Math.Max(value, second.DistanceTo(first.PointAt(positions[i])));
            }
            return value;
        }
        catch { return double.MaxValue; }
    }
    private static void IxviToReplaceVertex(Vertex retired, Vertex authoritative, ref LastTransitionRebuild_r a)
    {
        if (retired == null || authoritative == null || ReferenceEquals(retired, authoritative)) return;
        // Takes a snapshot of the incident edges, because ReplaceVertex may alter the retired
        // vertex's edge set during the loop. Only edges of a.bestFace that still reference the
        // retired vertex are moved, and a.bestBoundary is left alone.
        var incident = new List<Edge>(retired.Edges);
        foreach (Edge edge in incident)
        {
            if (edge == null || ReferenceEquals(edge, a.bestBoundary)) continue;
            if (!(ReferenceEquals(edge.PrimaryFace, a.bestFace) || ReferenceEquals(edge.SecondaryFace, a.bestFace))) continue;
            if (!(ReferenceEquals(edge.Vertex1, retired) || ReferenceEquals(edge.Vertex2, retired))) continue;
            edge.ReplaceVertex(retired, authoritative);
        }
    }
    /// <summary>
    /// Takes 13 samples at i/12 and measures each against its projection onto the surface through
    /// PositionOf and PointAt. The largest distance is returned, or double.MaxValue on null input
    /// or an exception.
    /// </summary>
    internal static double IxviToMaximumCurveSurfaceResidual(ICurve curve, ISurface surface)
    {
        if (curve == null || surface == null) return double.MaxValue;
        try
        {
            double value = 0.0;
            for (int i = 0; i <= 12; i++)
            {
                GeoPoint point = curve.PointAt(i / 12.0);
                value = System.Math.Max(value, point | surface.PointAt(surface.PositionOf(point)));
            }
            return value;
        }
        catch { return double.MaxValue; }
    }

    /// <summary>
    /// Chains the edges greedily by nearest endpoint, starting at the first edge and trying each of
    /// its two orientations.
    /// </summary>
    internal static bool IxviToTryOrderClosedEdgeRing(
        Edge[] openEdges, double tolerance, out List<Edge> ordered)
    {
        ordered = null;
        // Ring sizes outside 3..8 are refused outright.
        if (openEdges == null || openEdges.Length < 3 || openEdges.Length > 8) return false;
        for (int attempt = 0; attempt < 2; attempt++)
        {
            var result = new List<Edge> { openEdges[0] };
            var used = new HashSet<Edge> { openEdges[0] };
            // Attempt 0 walks from Vertex1 to Vertex2 of the first edge, and attempt 1 walks the
            // other way. first is the point where the ring must close.
            GeoPoint first = attempt == 0 ? openEdges[0].Vertex1.Position : openEdges[0].Vertex2.Position;
            GeoPoint current = attempt == 0 ? openEdges[0].Vertex2.Position : openEdges[0].Vertex1.Position;
            while (result.Count < openEdges.Length)
            {
                Edge next = null;
                GeoPoint nextEnd = GeoPoint.Origin;
                double nextDistance = double.MaxValue;
                // Picks, among unused edges, the endpoint closest to the current end, and the far
                // endpoint of that edge becomes the new current end. On equal distances the
                // earlier candidate is kept.
                for (int i = 0; i < openEdges.Length; i++)
                {
                    Edge edge = openEdges[i];
                    if (edge == null || used.Contains(edge) || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                    double d1 = current | edge.Vertex1.Position;
                    if (d1 < nextDistance) { nextDistance = d1; next = edge; nextEnd = edge.Vertex2.Position; }
                    double d2 = current | edge.Vertex2.Position;
                    if (d2 < nextDistance) { nextDistance = d2; next = edge; nextEnd = edge.Vertex1.Position; }
                }
                // A gap larger than tolerance stops this attempt early, and the closure test below
                // then fails.
                if (next == null || nextDistance > tolerance) break;
                result.Add(next);
                used.Add(next);
                current = nextEnd;
            }
            // Success needs every edge placed and the last free end back at the start. For
            // example, with edges AB, BC, CA and starting at B, BC is picked, then CA, ending at A
            // = first.
            if (result.Count == openEdges.Length && (current | first) <= tolerance)
            {
                ordered = result;
                return true;
            }
        }
        return false;
    }
    private static void IxviToTrace(string message, ref ExistingEndpointRebuild_r a)
    {
        // Writes to standard error only when traceExistingEndpoint is set, prefixed with the
        // shared stopwatch's elapsed milliseconds.
        if (!a.traceExistingEndpoint) return;
        System.Console.Error.WriteLine("[RoundEdges existing-endpoint +" +
            a.existingEndpointStopwatch.ElapsedMilliseconds + "ms] " + message);
    }
    private static bool IxviToFindEndPlane(int endIndex, Face cylinderFaceToIgnore, out Face endFace, ref ExistingEndpointRebuild_r a)
    {
        endFace = null;
        // The end face must contain corner c and two test points tangentDistance inside it along
        // both inward directions. The first face passing every test is returned.
        GeoPoint c = a.corners[endIndex];
        GeoPoint primaryTest = c + a.tangentDistance * a.primaryInward;
        GeoPoint secondaryTest = c + a.tangentDistance * a.secondaryInward;
        foreach (Face candidate in a.toRound.Faces)
        {
            // The edge's own two faces, the given cylinder face and non-planar faces are excluded
            // from the end-plane search.
            if (candidate == null || ReferenceEquals(candidate, a.edge.PrimaryFace) || ReferenceEquals(candidate, a.edge.SecondaryFace) || ReferenceEquals(candidate, cylinderFaceToIgnore) || !(candidate.Surface is PlaneSurface))
                continue;
            GeoVector candidateNormal = candidate.Surface.GetNormal(
                candidate.Surface.PositionOf(c));
            if (candidateNormal.IsNullVector()) continue;
            candidateNormal.Norm();
            // With a unit selectedDirection, a |cos| below 0.9 means more than about 25.8° from
            // parallel, and such faces are skipped. Either normal orientation is accepted.
            if (System.Math.Abs(candidateNormal * a.selectedDirection) < 0.9)
                continue;
            // Requiring the two inward test points as well as the corner ties the plane to both
            // sides of the corner, not just to the single point c.
            if (FaceContainsPoint3D(candidate, c, a.precision) &&
                FaceContainsPoint3D(candidate, primaryTest, a.precision) &&
                FaceContainsPoint3D(candidate, secondaryTest, a.precision))
            {
                endFace = candidate;
                return true;
            }
        }
        return false;
    }
    /// Finds the arc of the already rounded cylinder which belongs to the unchanged
    /// end plane and identifies which body face owns the line generator.
    private static bool IxviToFindCylinder(int endIndex, out Face cylinderFace, out Face commonPlaneFace, out Face otherPlaneFace, out GeoVector commonInward, out GeoVector otherInward, out Edge commonPlaneBoundary, out Edge otherPlaneBoundary, ref ExistingEndpointRebuild_r a)
    {
        cylinderFace = null;
        commonPlaneFace = null;
        otherPlaneFace = null;
        commonInward = GeoVector.NullVector;
        otherInward = GeoVector.NullVector;
        commonPlaneBoundary = null;
        otherPlaneBoundary = null;
        // endIndex 0 selects Vertex1, and any other value selects Vertex2.
        Vertex endpoint = endIndex == 0 ? a.edge.Vertex1 : a.edge.Vertex2;
        if (endpoint == null) return false;
        // A rounded endpoint between an already rounded face and an unchanged
        // end plane is bounded by two curves: the line generator on the
        // unchanged plane and the other boundary on the rounded planar face.
        var cylindersByFace = new Dictionary<Face, List<System.Tuple<Edge, Face>>>();
        // Collects, per cylinder face, the edges at the endpoint that separate that cylinder from
        // one of the rounded edge's two faces, each paired with that adjacent face.
        foreach (Edge edge in a.toRound.Edges)
        {
            if (edge == null || ReferenceEquals(edge, a.edge)) continue;
            bool incidentToEndpoint = ReferenceEquals(edge.Vertex1, endpoint) || ReferenceEquals(edge.Vertex2, endpoint);
            if (!incidentToEndpoint) continue;
            Face cylinderCandidate = null, adjacentCandidate = null;
            // The primary side is checked first; when it qualifies as the cylinder, the secondary
            // side is not examined.
            if (edge.PrimaryFace != null && !ReferenceEquals(edge.PrimaryFace, a.edge.PrimaryFace) && !ReferenceEquals(edge.PrimaryFace, a.edge.SecondaryFace) && edge.PrimaryFace.Surface is ICylinder)
            {
                cylinderCandidate = edge.PrimaryFace;
                adjacentCandidate = edge.SecondaryFace;
            }
            else if (edge.SecondaryFace != null && !ReferenceEquals(edge.SecondaryFace, a.edge.PrimaryFace) && !ReferenceEquals(edge.SecondaryFace, a.edge.SecondaryFace) && edge.SecondaryFace.Surface is ICylinder)
            {
                cylinderCandidate = edge.SecondaryFace;
                adjacentCandidate = edge.PrimaryFace;
            }
            // Keeps only cylinder edges whose other side is one of the two faces of the rounded
            // edge.
            if (cylinderCandidate == null || !(ReferenceEquals(adjacentCandidate, a.edge.PrimaryFace) || ReferenceEquals(adjacentCandidate, a.edge.SecondaryFace)))
                continue;
            if (!cylindersByFace.TryGetValue(cylinderCandidate, out var list))
            {
                list = new List<System.Tuple<Edge, Face>>();
                cylindersByFace[cylinderCandidate] = list;
            }
            list.Add(new System.Tuple<Edge, Face>(edge, adjacentCandidate));
        }

        foreach (KeyValuePair<Face, List<System.Tuple<Edge, Face>>> pair in cylindersByFace)
        {
            Face commonCandidate = null, otherCandidate = null;
            Edge commonBoundary = null, otherBoundary = null;
            for (int i = 0; i < pair.Value.Count; i++)
            {
                Edge boundary = pair.Value[i].Item1;
                Face adjacent = pair.Value[i].Item2;
                // A Line boundary is taken as the generator on the common plane, and any other
                // curve type as the other boundary. When several of one kind exist, the last one
                // wins.
                if (boundary.Curve3D is Line)
                {
                    commonCandidate = adjacent;
                    commonBoundary = boundary;
                }
                else
                {
                    otherCandidate = adjacent;
                    otherBoundary = boundary;
                }
            }
            // Both boundaries must be present, so a cylinder seen with only one kind is passed
            // over.
            if (commonCandidate == null || otherCandidate == null || commonBoundary == null || otherBoundary == null) continue;
            // Returns the first complete cylinder in the dictionary's enumeration order.
            cylinderFace = pair.Key;
            commonPlaneFace = commonCandidate;
            otherPlaneFace = otherCandidate;
            commonPlaneBoundary = commonBoundary;
            otherPlaneBoundary = otherBoundary;
            // Each inward direction follows whichever of the edge's two faces that plane is.
            commonInward = ReferenceEquals(commonPlaneFace, a.edge.PrimaryFace) ? a.primaryInward : a.secondaryInward;
            otherInward = ReferenceEquals(otherPlaneFace, a.edge.PrimaryFace) ? a.primaryInward : a.secondaryInward;
            return true;
        }
        return false;
    }
    private static bool IxviToClipRadialOnCylinder(GeoPoint generatorStart, Face supportFace, string supportName, out GeoPoint cylinderPoint, ref ExistingEndpointRebuild_r a)
    {
        cylinderPoint = GeoPoint.Origin;
        // The radial line runs from the generator start along fromPlaneToCylinderDirection, with
        // length edgeLength + extension, and is intersected within the existing cylinder face's
        // domain.
        Line radial = Line.TwoPoints(generatorStart, generatorStart + (a.edgeLength + a.extension) * a.fromPlaneToCylinderDirection);
        a.existingCylinderFace.Surface.Intersect(radial, a.existingCylinderFace.Domain, out GeoPoint[] hits, out GeoPoint2D[] uv, out double[] parameter);
        if (hits == null || hits.Length == 0)
        {
            IxviToTrace("reject: no cylinder hit on " + supportName, ref a);
            return false;
        }
        IxviToTrace(supportName + " cylinder hits=" + hits.Length, ref a);
        double best = double.NegativeInfinity;
        for (int i = 0; i < hits.Length; i++)
        {
            // A hit is kept only if it lies in both the cylinder face and supportFace within
            // max(10·precision, 1e-6). For example, precision 1e-8 gives 1e-6, and precision 1e-5
            // gives 1e-4.
            if (!FaceContainsPoint3D(a.existingCylinderFace, hits[i], System.Math.Max(a.precision * 10.0, 1e-6))) continue;
            if (!FaceContainsPoint3D(supportFace, hits[i], System.Math.Max(a.precision * 10.0, 1e-6))) continue;
            // Uses the intersection's own line parameter when one is available, and otherwise
            // projects the hit onto the line.
            double p = parameter != null && i < parameter.Length ? parameter[i] : radial.PositionOf(hits[i]);
            // Keeps the usable hit farthest along the radial line.
            if (p > best) { best = p; cylinderPoint = hits[i]; }
        }
        if (double.IsNegativeInfinity(best))
        {
            IxviToTrace("reject: no usable cylinder hit on " + supportName, ref a);
            return false;
        }
        // A hit at the start point would make a degenerate radial segment, so it is refused.
        if ((cylinderPoint | generatorStart) < a.precision)
        {
            IxviToTrace("reject: cylinder hit equals generator start on " + supportName, ref a);
            return false;
        }
        return true;
    }
    /// Reattaches an unchanged planar face of the source semantic cluster to a
    /// spatially exact replacement boundary edge.
    private static bool IxviToReuseUnchangedClusterBoundaryFaces(Face clonedSourceFace, System.Collections.Generic.List<Face> replacements, double tolerance, ref ExistingEndpointRebuild_r a)
    {
        // Having nothing to match is not a failure, so true is returned.
        if (clonedSourceFace == null || replacements == null || replacements.Count == 0) return true;
        // Ensures each replacement edge can be consumed by only one source edge.
        var reusedReplacementEdges = new System.Collections.Generic.HashSet<Edge>();
        foreach (Edge sourceEdge in clonedSourceFace.AllEdges)
        {
            // Edges that were deliberately rebuilt keep their new geometry and are not matched.
            if (sourceEdge?.Curve3D == null || sourceEdge.Vertex1 == null || sourceEdge.Vertex2 == null || a.deliberatelyRebuiltEdges.Contains(sourceEdge)) continue;
            Face bestFace = null;
            Edge bestBoundary = null;
            bool reverse = false;
            double best = double.MaxValue;
            for (int r = 0; r < replacements.Count; r++)
            {
                Face replacementFace = replacements[r];
                if (replacementFace == null) continue;
                foreach (Edge replacementEdge in replacementFace.AllEdges)
                {
                    if (replacementEdge?.Curve3D == null || replacementEdge.Vertex1 == null || replacementEdge.Vertex2 == null || reusedReplacementEdges.Contains(replacementEdge)) continue;
                    // forward pairs Vertex1 with Vertex1 and Vertex2 with Vertex2, while backward
                    // crosses them. Each score is the worse of its two endpoint distances.
                    double forward = System.Math.Max(sourceEdge.Vertex1.Position | replacementEdge.Vertex1.Position, sourceEdge.Vertex2.Position | replacementEdge.Vertex2.Position);
                    double backward = System.Math.Max(sourceEdge.Vertex1.Position | replacementEdge.Vertex2.Position, sourceEdge.Vertex2.Position | replacementEdge.Vertex1.Position);
                    // For example, with source A→B and replacement B→A, forward is about |AB| and
                    // backward about 0, so the reversed pairing is chosen.
                    bool candidateReverse = backward < forward;
                    double endpointResidual = candidateReverse ? backward : forward;
                    if (!double.IsFinite(endpointResidual) || endpointResidual > tolerance) continue;
                    double curveResidual = IxviToMaximumReplacementCurveDistance(sourceEdge.Curve3D, replacementEdge.Curve3D);
                    if (!double.IsFinite(curveResidual) || curveResidual > tolerance) continue;
                    // The smallest sum of endpoint and curve residual wins, and each part must
                    // also lie within tolerance on its own.
                    double total = endpointResidual + curveResidual;
                    if (total < best)
                    {
                        best = total;
                        bestFace = replacementFace;
                        bestBoundary = replacementEdge;
                        reverse = candidateReverse;
                    }
                }
            }
            if (bestFace == null || bestBoundary == null) continue;
            // Clones the replacement's parameter curve on the best face and resolves its direction
            // against the source 3D curve. A pair whose parameter curve does not follow the source
            // curve within tolerance is skipped.
            ICurve2D boundaryCurve = bestBoundary.Curve2D(bestFace)?.Clone();
            if (boundaryCurve == null || !IxviToTryResolvePCurveForward(bestFace, boundaryCurve, sourceEdge.Curve3D, out bool boundaryForward, out double uvResidual) || !double.IsFinite(uvResidual) || uvResidual > tolerance)
                continue;
            // Orders the source vertices to line up with replacement Vertex1 and Vertex2 under the
            // chosen pairing.
            Vertex sourceFirst = reverse ? sourceEdge.Vertex2 : sourceEdge.Vertex1;
            Vertex sourceSecond = reverse ? sourceEdge.Vertex1 : sourceEdge.Vertex2;
            Vertex replacementVertex1 = bestBoundary.Vertex1, replacementVertex2 = bestBoundary.Vertex2;
            var reuse = new BoundaryReuse_r { bestFace = bestFace, bestBoundary = bestBoundary };
            // Before the swap, the best face's other edges are moved onto the source vertex
            // objects, so the substituted source edge connects to them by identity.
            IxviToReplaceVertex(replacementVertex1, sourceFirst, ref reuse);
            IxviToReplaceVertex(replacementVertex2, sourceSecond, ref reuse);
            // The source edge keeps its 3D curve but takes the best face in place of the cloned
            // source face, using the resolved parameter curve. A failure here ends the whole reuse
            // with false.
            if (!sourceEdge.RemapFacePreservingCurve3D(clonedSourceFace, bestFace, boundaryCurve, boundaryForward))
                return false;
            // Swaps the source edge in for the replacement edge on the face, then detaches the
            // replacement edge and records it so no later source edge picks it.
            bestFace.SubstitudeEdge(bestBoundary, sourceEdge);
            bestBoundary.DisconnectFromFace(bestFace);
            reusedReplacementEdges.Add(bestBoundary);
            IxviToTrace("reused unchanged boundary face=" + (clonedSourceFace.Surface?.GetType().Name ?? "null") + " curve=" + sourceEdge.Curve3D.GetType().Name + " reverse=" + reverse + " residual=" + best.ToString("G17"), ref a);
        }
        return true;
    }
    /// <summary>
    /// Measures the largest residual between two bounded exact curves using a
    /// fixed parameter set. Used as a bidirectional identity test between a
    /// source boundary and a replacement planar-face boundary.
    /// </summary>
    internal static double IxviToMaximumReplacementCurveDistance(
        ICurve first, ICurve second)
    {
        // Null input here, and any exception below, yields double.MaxValue, which fails every
        // finite tolerance test.
        if (first == null || second == null) return double.MaxValue;
        try
        {
            double residual = 0.0;
            double[] positions = { 0.0, 0.125, 0.25, 0.5, 0.75, 0.875, 1.0 };
            for (int i = 0; i < positions.Length; i++)
            {
                residual = System.Math.Max(
                    residual, first.DistanceTo(second.PointAt(positions[i])));
                residual = System.Math.Max(
                    residual, second.DistanceTo(first.PointAt(positions[i])));
            }
            return residual;
        }
        catch
        {
            return double.MaxValue;
        }
    }
    /// Replaces every still-incident boundary edge of the retired vertex by the authoritative vertex object.
    private static void IxviToReplaceVertex(
        Vertex retired, Vertex authoritative, ref BoundaryReuse_r a)
    {
        if (retired == null || authoritative == null ||
            ReferenceEquals(retired, authoritative)) return;
        // Takes a snapshot of the incident edges, because ReplaceVertex may change the retired
        // vertex's edges while the loop runs.
        var incident = new System.Collections.Generic.List<Edge>(retired.Edges);
        foreach (Edge candidate in incident)
        {
            // The best boundary is skipped because it is detached from the face afterwards and
            // keeps its own vertices.
            if (candidate == null ||
                ReferenceEquals(candidate, a.bestBoundary)) continue;
            bool planarFace = ReferenceEquals(candidate.PrimaryFace, a.bestFace) ||
                ReferenceEquals(candidate.SecondaryFace, a.bestFace);
            if (!planarFace) continue;
            if (!(ReferenceEquals(candidate.Vertex1, retired) ||
                ReferenceEquals(candidate.Vertex2, retired))) continue;
            candidate.ReplaceVertex(retired, authoritative);
        }
    }
    private static Shell IxviToValidatedOutwardShellRequired(Shell[] candidates, string label, out double selectedVolume, ref ExistingEndpointRebuild_r a)
    {
        // Returns the first candidate that has no open edges, is closed, passes the consistency
        // check and shares all four transition boundaries, or null if none does. Later candidates
        // are still checked and traced.
        selectedVolume = 0.0;
        if (candidates == null || candidates.Length == 0)
        {
            IxviToTrace(label + ": no sewn candidates", ref a);
            return null;
        }
        Shell requiredShell = null;
        IxviToTrace(label + ": candidates=" + candidates.Length, ref a);
        for (int c = 0; c < candidates.Length; c++)
        {
            Shell candidate = candidates[c];
            if (candidate == null) continue;
            try
            {
                IxviToTrace(label + ": candidate " + c + " recalc begin", ref a);
                // Vertices are recalculated and the orientation made outward first, so the
                // following tests run on the updated shell.
                candidate.RecalcVertices();
                IxviToTrace(label + ": candidate " + c + " recalc end", ref a);
                IxviToTrace(label + ": candidate " + c + " orient begin", ref a);
                candidate.AssertOutwardOrientation();
                IxviToTrace(label + ": candidate " + c + " orient end", ref a);
                IxviToTrace(label + ": candidate " + c + " open begin", ref a);
                int openCount = candidate.OpenEdges.Length;
                IxviToTrace(label + ": candidate " + c + " open end=" + openCount, ref a);
                IxviToTrace(label + ": candidate " + c + " closed begin", ref a);
                bool closed = candidate.IsClosed;
                IxviToTrace(label + ": candidate " + c + " closed end=" + closed, ref a);
                IxviToTrace(label + ": candidate " + c + " consistency begin", ref a);
                bool consistent = candidate.CheckConsistency();
                IxviToTrace(label + ": candidate " + c + " consistency end=" + consistent, ref a);
                if (openCount != 0 || !closed || !consistent)
                {
                    IxviToTrace(label + ": reject candidate " + c + " open=" + openCount + " closed=" + closed + " consistent=" + consistent + " faces=" + candidate.Faces.Length, ref a);
                    // Open edges are listed only while tracing, and an exception during that
                    // listing is ignored.
                    if (a.traceExistingEndpoint)
                    {
                        try
                        {
                            Edge[] open = candidate.OpenEdges;
                            for (int open_index = 0; open_index < open.Length; open_index++)
                            {
                                Edge edge = open[open_index];
                                if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                                GeoPoint p1 = edge.Vertex1.Position, p2 = edge.Vertex2.Position;
                                IxviToTrace("open[" + open_index + "] " + (edge.Curve3D == null ? "null" : edge.Curve3D.GetType().Name) + " face=" + (edge.PrimaryFace?.Surface == null ? "null" : edge.PrimaryFace.Surface.GetType().Name) + " " + p1.x.ToString("G9") + "," + p1.y.ToString("G9") + "," + p1.z.ToString("G9") + " -> " + p2.x.ToString("G9") + "," + p2.y.ToString("G9") + "," + p2.z.ToString("G9"), ref a);
                            }
                        }
                        catch { }
                    }
                    continue;
                }
                // Every transition boundary must be shared by the candidate shell
                // within the exact boundary tolerance.
                ICurve[] expectedBoundaries =
                {
                    a.upperTransitionBoundary,
                    a.lowerTransitionBoundary,
                    a.commonTransitionBoundary,
                    a.otherTransitionBoundary
                };
                string[] expectedNames =
                {
                    "existing-fillet/transition",
                    "new-fillet/transition",
                    "common-plane/transition",
                    "other-plane/transition"
                };
                bool compatible = true;
                double maxPoint = 0.0, maxAngle = 0.0;
                // Each expected boundary must be shared within exactBoundaryTolerance, and the
                // first failure rejects the candidate. For accepted candidates, the worst point,
                // parameter and angle residuals are traced.
                for (int e = 0; e < expectedBoundaries.Length; e++)
                {
                    if (!IxviToValidateSharedTransitionBoundary(candidate, expectedBoundaries[e],
                        a.exactBoundaryTolerance, 0.5, out double point, out double uv,
                        out double angle, out string reason))
                    {
                        IxviToTrace(label + ": reject candidate " + c + " transition-boundary=" + expectedNames[e] + " reason=" + reason + " primaryResidual=" + point.ToString("G17") + " secondaryResidual=" + uv.ToString("G17") + " maximumAngleDegrees=" + angle.ToString("G17"), ref a);
                        compatible = false;
                        break;
                    }
                    maxPoint = System.Math.Max(maxPoint, System.Math.Max(point, uv));
                    maxAngle = System.Math.Max(maxAngle, angle);
                }
                if (!compatible) continue;
                IxviToTrace(label + ": accept candidate " + c + " faces=" + candidate.Faces.Length + " maximumSeamResidual=" + maxPoint.ToString("G17") + " maximumSeamAngleDegrees=" + maxAngle.ToString("G17"), ref a);
                // Only the first accepted candidate is kept as the result.
                if (requiredShell == null) requiredShell = candidate;
            }
            catch (System.Exception ex)
            {
                // An exception in any check skips that candidate after tracing the exception's
                // type name.
                IxviToTrace(label + ": candidate " + c + " exception " + ex.GetType().Name, ref a);
            }
        }
        return requiredShell;
    }
    /// <summary>Returns true when an edge is incident with a logical vertex.</summary>
    internal static bool IxviToIsEdgeIncidentWithVertex(Edge edge, Vertex vertex)
    {
        // Tests incidence by reference, so a different vertex object at the same position does not
        // count.
        return edge != null && (ReferenceEquals(edge.Vertex1, vertex) || ReferenceEquals(edge.Vertex2, vertex));
    }
    /// <summary>
    /// Clones a 3D curve for a replacement boundary, optionally reversed.
    /// </summary>
    internal static ICurve IxviToCloneBoundaryCurve(
        ICurve curve, bool reverse = false)
    {
        if (curve == null) return null;
        ICurve candidate = curve.Clone();
        // Only the returned candidate is reversed; a null clone is returned as null.
        if (candidate != null && reverse) candidate.Reverse();
        return candidate;
    }
    /// <summary>Returns the other incident planar face of a boundary edge.</summary>
    internal static Face IxviToOpposingPlanarFace(Edge edge, Face face)
    {
        // When face is not the primary face, the primary face is returned, even when face lies on
        // neither side.
        return ReferenceEquals(edge.PrimaryFace, face) ? edge.SecondaryFace : edge.PrimaryFace;
    }
    /// <summary>Returns the face incident with a boundary edge on the opposite side of face.</summary>
    internal static Face IxviToOppositeFace(Edge edge, Face face)
    {
        // Uses the same rule: the primary face is returned unless face is the primary face.
        return ReferenceEquals(edge.PrimaryFace, face) ? edge.SecondaryFace : edge.PrimaryFace;
    }
    /// <summary>Formats a point with six significant digits per coordinate.</summary>
    internal static string IxviToPointText(GeoPoint point)
    {
        // G6 keeps six significant digits, so 1234.5678 becomes 1234.57.
        return point.x.ToString("G6") + "," + point.y.ToString("G6") + "," + point.z.ToString("G6");
    }
    /// <summary>Formats a two-dimensional point with six significant digits per coordinate.</summary>
    internal static string IxviToPointText(GeoPoint2D point)
    {
        return point.x.ToString("G6") + "," + point.y.ToString("G6");
    }
    private static void IxviToTrace(string message, ref VertexChamfer_d a)
    {
        // Writes corner tracing to standard error only when traceCorner is set.
        if (!a.traceCorner) return;
        System.Console.Error.WriteLine("[RoundEdges corner] " + message);
    }
    /// <summary>
    /// Traces the reason for a spatial-corner rejection and returns null.
    /// </summary>
    private static Shell IxviToRejectVertex(string reason, ref VertexChamfer_d a)
    {
        // Returning null lets a caller trace and reject in a single return statement.
        IxviToTrace("reject: " + reason, ref a);
        return null;
    }
    /// <summary>
    /// Adds a planar face once to the corner faces; non-planar faces are rejected.
    /// </summary>
    private static bool IxviToAddCornerFace(Face face, ref VertexChamfer_d a)
    {
        // Null or non-planar faces return false, and a face already in the list returns true
        // without being added twice.
        if (face == null || !(face.Surface is PlaneSurface)) return false;
        for (int i = 0; i < a.cornerFaces.Count; i++)
            if (ReferenceEquals(a.cornerFaces[i], face)) return true;
        a.cornerFaces.Add(face);
        return true;
    }
}
