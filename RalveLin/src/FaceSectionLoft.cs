/*
 * Lofts a solid or open shell between two closed sections. Make clones and flattens both sections,
 * then tries every cyclic phase of the second in both directions and keeps the pairing with the
 * smallest sum of squared gaps at sample points. Each matched curve pair becomes one ruled face,
 * and the optional caps are added before the faces are sewn and checked. ExactRuledSurface uses a
 * degree-one NURBS surface when PolesInBasis can express both curves in one clamped polynomial
 * basis, and a RuledSurface otherwise. Boundary separately chains a face's outline edges into one
 * closed path.
 */
using System;
using RalveLin.GeoObject;
using Path = RalveLin.GeoObject.Path;

namespace RalveLin;

#nullable enable

/// <summary>
/// Lofts ruled faces between two closed sections and optionally closes them with planar
/// end caps into a solid.
/// </summary>
public static class FaceSectionLoft
{
    /// <summary>
    /// Returns the closed outer boundary of a face without holes, with every edge curve
    /// oriented along the face, or null when no such boundary can be built.
    /// </summary>
    public static Path? Boundary(Face face)
    {
        // Faces with holes have more than one boundary, so only a single outer loop is accepted.
        if (face == null || face.HoleCount != 0 || face.OutlineEdges.Length == 0)
            return null;
        var segments = new System.Collections.Generic.List<ICurve>();
        foreach (var edge in face.OutlineEdges)
        {
            if (edge.Curve3D == null)
                return null;
            // The edge curve is cloned so that reversing it leaves the face's own edge untouched;
            // reversal makes the segments chain head to tail in the face's direction.
            var segment = edge.Curve3D.Clone();
            if (!edge.Forward(face))
                segment.Reverse();
            segments.Add(segment);
        }
        var result = Path.FromSegments(segments, true);
        // The property pattern rejects both a null result and a path that failed to close.
        return result is { IsClosed: true } ? result : null;
    }

    /// <summary>
    /// Returns no result when either section is not closed, an uncapped section is not planar,
    /// a cap has holes, the sections do not have the same number of curves, the sections
    /// coincide, or the sewn shell or solid is inconsistent, open or has no volume.
    /// </summary>
    public static IGeoObject? Make(Path first, Face? firstCap, Path second, Face? secondCap, bool makeSolid, Project? project = null)
    {
        // A supplied cap stands in for the planarity check on its section. When a cap is null, the
        // lifted comparison HoleCount > 0 is false and does not reject.
        if (first == null || second == null || !first.IsClosed || !second.IsClosed ||
            (firstCap == null && first.GetPlanarState() != PlanarState.Planar) ||
            (secondCap == null && second.GetPlanarState() != PlanarState.Planar) ||
            firstCap?.HoleCount > 0 || secondCap?.HoleCount > 0)
            return null;

        try
        {
            // The Flatten and permutation steps below run on clones rather than on the caller's
            // paths.
            first = first.Clone() as Path;
            second = second.Clone() as Path;
            first!.Flatten();
            second!.Flatten();
            int count = first.CurveCount;
            // Curves are paired by index, so both sections need the same curve count.
            if (count < 2 || count != second.CurveCount)
                return null;

            // A section has no privileged phase or direction.
            Path? bestSecond = null; var bestScore = double.MaxValue;
            // With count 4 there are 8 candidates, and each is scored from 4 × 5 = 20 point pairs.
            for (int direction = 0; direction < 2; ++direction)
            {
                var candidate = second.Clone() as Path;
                if (direction != 0) ((ICurve)candidate!).Reverse();
                for (int phase = 0; phase < count; ++phase)
                {
                    var r = candidate!.Clone() as Path;
                    r!.CyclicalPermutation(phase);
                    double score = 0.0;
                    // Sampling along each curve, not only at its end-points, keeps a twisted
                    // pairing from scoring as well as the straight one.
                    for (int index = 0; index < count; ++index)
                        for (int sample = 0; sample <= 4; ++sample)
                        {
                            // Parameters 0, 0.25, 0.5, 0.75 and 1 are sampled on each curve, and
                            // the `|` operator yields the distance between the two points.
                            double sampleGap = first.Curve(index).PointAt(sample / 4.0) | r.Curve(index).PointAt(sample / 4.0);
                            score += sampleGap * sampleGap;
                        }
                    // Because the comparison is strict, ties keep the earliest candidate, which is
                    // the unreversed one with the lowest phase.
                    if (score < bestScore)
                    {
                        bestScore = score;
                        bestSecond = r;
                    }
                }
            }
            // A near-zero best score means every sample coincides, so the sections lie on top of
            // each other.
            if (bestSecond == null || bestScore <= Precision.eps * Precision.eps)
                return null;
            second = bestSecond;

            var faces = new System.Collections.Generic.List<Face>();
            for (int i = 0; i < count; ++i)
            {
                var surface = ExactRuledSurface(first.Curve(i), second.Curve(i));
                // Every face is trimmed to the unit parameter square, which matches the [0,1]
                // knots that ExactRuledSurface normalizes to.
                faces.Add(Face.MakeFace(surface, new Shapes.SimpleShape(Shapes.Border.MakeRectangle(0, 1, 0, 1))));
            }
            if (makeSolid)
            {
                // A cap built from the path via Make3D.MakeFace may cast to null; the check below
                // catches that.
                faces.Add(firstCap != null ? firstCap.Clone() as Face : Make3D.MakeFace(first, null, false) as Face);
                faces.Add(secondCap != null ? secondCap.Clone() as Face : Make3D.MakeFace(second, null, false) as Face);
            }
            if (faces.Exists(face => face == null))
                return null;

            var shell = Shell.SewFacesTopology(faces.ToArray(), Precision.eps);
            if (shell == null || !shell.CheckConsistency())
                return null;
            if (!makeSolid)
            {
                if (project != null) project.SetDefaults(shell);
                return shell;
            }
            // A closed solid may have no open edges apart from degenerate pole edges.
            if (shell.OpenEdgesExceptPoles.Length != 0)
                return null;
            shell.AssertOutwardOrientation();
            var result = Solid.MakeSolid(shell);
            // Strict validation runs with a looser tolerance of 100 × eps, after which a finite,
            // nonzero volume is still required.
            if (result == null || !BRepDiagnostics.ValidateSolidStrict(result, Precision.eps * 100.0, out _))
                return null;
            var volume = result.Volume(Precision.eps);
            if (!double.IsFinite(volume) || Math.Abs(volume) <= Precision.eps)
                return null;
            if (project != null) project.SetDefaults(result);
            return result;
        }
        catch (Exception ex) when (ex is not System.Threading.ThreadAbortException)
        {
            return null;
        }
    }

    /// <summary>
    /// Builds a NurbsSurface, linear between the two curves, when both are lines or polynomial
    /// B-splines that share one clamped basis; otherwise returns a <see cref="RuledSurface"/>.
    /// </summary>
    private static ISurface ExactRuledSurface(ICurve first, ICurve second)
    {
        // Two lines give no basis curve and fall through to a RuledSurface; a line paired with a
        // B-spline borrows that spline's basis.
        var basisCurve = first as BSpline ?? second as BSpline;
        if (basisCurve != null && (first is Line || first is BSpline) && (second is Line || second is BSpline) &&
            Polynomial(basisCurve) && basisCurve.Degree > 0)
        {
            int degree = basisCurve.Degree;
            double a = basisCurve.Knots[0];
            double span = basisCurve.Knots[^1] - a;
            // Clamped means the end knots have multiplicity degree + 1, so the curve passes
            // through its first and last poles.
            if (span > 0.0 && basisCurve.Multiplicities[0] == degree + 1 &&
                basisCurve.Multiplicities[^1] == degree + 1)
            {
                // The knots are expanded by multiplicity and normalized: knots {2, 5} with
                // multiplicities {3, 3} give span 3 and u = {0, 0, 0, 1, 1, 1}.
                var unit = new System.Collections.Generic.List<double>();
                for (int index = 0; index < basisCurve.Knots.Length; ++index)
                    for (int copy = 0; copy < basisCurve.Multiplicities[index]; ++copy)
                        unit.Add((basisCurve.Knots[index] - a) / span);
                var u = unit.ToArray();
                var firstPoles = PolesInBasis(first, basisCurve, u);
                var secondPoles = PolesInBasis(second, basisCurve, u);
                if (firstPoles != null && secondPoles != null)
                {
                    var poles = new GeoPoint[firstPoles.Length, 2];
                    for (int index = 0; index < firstPoles.Length; ++index) { poles[index, 0] = firstPoles[index]; poles[index, 1] = secondPoles[index]; }
                    // v has degree 1 with knots {0, 0, 1, 1}, so each row interpolates linearly
                    // between the matching poles of the two curves.
                    return new NurbsSurface(poles, null, u, new[] { 0.0, 0.0, 1.0, 1.0 }, degree, 1, false, false);
                }
            }
        }
        return new RuledSurface(first.Clone(), second.Clone());
    }

    private static bool Polynomial(BSpline curve)
    {
        var weights = curve.Weights;
        // Equal nonzero weights cancel in the rational form, so the spline is a plain polynomial
        // B-spline.
        if (weights == null || weights.Length == 0)
            return true;
        for (int index = 1; index < weights.Length; ++index)
            if (Math.Abs(weights[index] - weights[0]) > 1.0e-14)
                return false;
        return weights[0] != 0.0;
    }

    private static GeoPoint[]? PolesInBasis(ICurve curve, BSpline basis, double[] knots)
    {
        if (curve is Line)
        {
            var poles = new GeoPoint[basis.PoleCount];
            for (int index = 0; index < poles.Length; ++index)
            {
                // Poles placed on a line at the Greville abscissae reproduce it exactly. For
                // degree 2 with u = {0, 0, 0, 1, 1, 1}, the abscissae are 0, 0.5 and 1.
                double greville = 0.0;
                for (int degree = 1; degree <= basis.Degree; ++degree)
                    greville += knots[index + degree];
                poles[index] = curve.PointAt(greville / basis.Degree);
            }
            return poles;
        }
        var source = curve as BSpline;
        if (source == null || !Polynomial(source) || source.Degree != basis.Degree ||
            source.PoleCount != basis.PoleCount || source.Knots.Length != basis.Knots.Length)
            return null;
        double a = source.Knots[0];
        double span = source.Knots[^1] - a;
        // The end poles must match the curve's end points, which confirms the clamped form.
        if (span <= 0.0 || (curve.StartPoint | source.Poles[0]) > Precision.eps ||
            (curve.EndPoint | source.Poles[source.PoleCount - 1]) > Precision.eps)
            return null;
        // cursor indexes the first copy of each distinct knot in the expanded vector, so its
        // normalized value can be compared with the basis.
        int cursor = 0;
        for (int index = 0; index < source.Knots.Length; ++index)
        {
            if (source.Multiplicities[index] != basis.Multiplicities[index] ||
                Math.Abs((source.Knots[index] - a) / span - knots[cursor]) > 1.0e-14)
                return null;
            cursor += source.Multiplicities[index];
        }
        // The pole array is copied so the new surface does not share the source curve's array.
        return (GeoPoint[])source.Poles.Clone();
    }
}
