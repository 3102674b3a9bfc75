/*
 * Merges curves in a selection that overlap or duplicate one another into single replacement
 * curves, without changing the model itself. Prepare accepts only curves that the model owns and
 * whose data is valid, and works on clones of them. It groups the clones by attribute key and,
 * inside each group, sweeps along the axis of widest spread, fusing pairs through TryUnify. It
 * returns the new curves, the originals they absorb, and a rebuilt selection that follows the
 * original order, so a caller can apply the swap later.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Holds the outcome of Prepare; applying it to the model is left to the caller.
    /// </summary>
    public sealed class CurveOverlapRemovalResult
    {
        internal CurveOverlapRemovalResult(GeoObjectList replacementObjects,
            GeoObjectList consumedObjects, GeoObjectList resultSelection)
        {
            ReplacementObjects = replacementObjects;
            ConsumedObjects = consumedObjects;
            ResultSelection = resultSelection;
        }

        public GeoObjectList ReplacementObjects { get; }
        public GeoObjectList ConsumedObjects { get; }
        public GeoObjectList ResultSelection { get; }
        /// <summary>
        /// One entry per merged set: each replacement stands for two or more consumed sources.
        /// </summary>
        public int UnifiedSetCount => ReplacementObjects.Count;

        /// <summary>
        /// Example: sources A, B and C merged into R1, plus D and E merged into R2, give 5 consumed
        /// minus 2 replacements, so 3 curves removed.
        /// </summary>
        public int RemovedCurveCount =>
            ConsumedObjects.Count - ReplacementObjects.Count;

        public bool HasChanges => ReplacementObjects.Count > 0;
    }

    public static class CurveOverlapRemovalOperations
    {
        /// <summary>
        /// Returns an empty result, with a copy of the selection, when there is nothing to merge.
        /// Otherwise it groups candidates, unifies them, orders the replacements and rebuilds the
        /// selection.
        /// </summary>
        public static CurveOverlapRemovalResult Prepare(Model model,
            GeoObjectList selection, double overlapTolerance = 0.0)
        {
            GeoObjectList replacementObjects = new GeoObjectList();

            // Fewer than two entries can never overlap. The selection is copied into a new list so
            // that the result never shares the caller's list.
            if (model == null || selection == null || selection.Count < 2)
            {
                return new CurveOverlapRemovalResult(
                    replacementObjects,
                    new GeoObjectList(),
                    selection == null ?
                        new GeoObjectList() :
                        new GeoObjectList((IGeoObject[])selection));
            }

            // Zero, negative, NaN or infinite tolerances all fall back to Precision.eps.
            double tolerance = overlapTolerance > 0.0 &&
                double.IsFinite(overlapTolerance) ?
                overlapTolerance : Precision.eps;

            Dictionary<CurveJoinOperations.AttributeKey, List<Candidate>> groups =
                new Dictionary<CurveJoinOperations.AttributeKey, List<Candidate>>();
            // Reference identity makes an object listed twice in the selection count once, which
            // keeps it out of two merges.
            HashSet<IGeoObject> seenSources =
                new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
            for (int i = 0; i < selection.Count; ++i)
            {
                IGeoObject source = selection[i];
                Candidate candidate;
                if (source == null || !seenSources.Add(source) ||
                    !TryCreateCandidate(model, source, i, out candidate))
                    continue;

                // Curves merge only with curves that have an equal attribute key, so differently
                // styled curves stay separate.
                CurveJoinOperations.AttributeKey key =
                    new CurveJoinOperations.AttributeKey(source);
                List<Candidate> group;
                if (!groups.TryGetValue(key, out group))
                {
                    group = new List<Candidate>();
                    groups.Add(key, group);
                }
                group.Add(candidate);
            }

            List<Replacement> replacements = new List<Replacement>();
            foreach (List<Candidate> group in groups.Values)
            {
                // A group with one member has nothing to merge with.
                if (group.Count > 1)
                    BuildGroupReplacements(group, tolerance, replacements);
            }
            // Each source belongs to at most one replacement and has its own selection index, so
            // these keys are distinct and the order is deterministic even though List.Sort is
            // unstable.
            replacements.Sort(delegate(Replacement left, Replacement right)
            {
                return left.FirstSelectionIndex.CompareTo(right.FirstSelectionIndex);
            });

            GeoObjectList resultObjects =
                new GeoObjectList(replacements.Count);
            GeoObjectList consumedObjects = new GeoObjectList();
            // Maps every consumed source to its replacement, so the walk below can swap sources in
            // place.
            Dictionary<IGeoObject, IGeoObject> replacementBySource =
                new Dictionary<IGeoObject, IGeoObject>(
                    ReferenceEqualityComparer.Instance);
            for (int c = 0; c < replacements.Count; ++c)
            {
                Replacement replacement = replacements[c];
                resultObjects.Add(replacement.Result);
                for (int s = 0; s < replacement.Sources.Count; ++s)
                {
                    IGeoObject source = replacement.Sources[s];
                    consumedObjects.Add(source);
                    replacementBySource[source] = replacement.Result;
                }
            }

            GeoObjectList resultSelection =
                new GeoObjectList(selection.Count - consumedObjects.Count +
                    resultObjects.Count);
            HashSet<IGeoObject> addedResults =
                new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
            HashSet<IGeoObject> addedUnconverted =
                new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
            // Walks the original order. A replacement is emitted once, at the position of its
            // earliest source. Other entries are kept once and nulls are dropped. Example: [A, B,
            // C], with A and C merged into R, gives [R, B].
            for (int selected = 0; selected < selection.Count; ++selected)
            {
                IGeoObject source = selection[selected];
                IGeoObject replacement;
                if (source != null && replacementBySource.TryGetValue(source, out replacement))
                {
                    if (addedResults.Add(replacement))
                        resultSelection.Add(replacement);
                }
                else if (source != null && addedUnconverted.Add(source))
                {
                    resultSelection.Add(source);
                }
            }

            return new CurveOverlapRemovalResult(
                resultObjects, consumedObjects, resultSelection);
        }

        /// <summary>
        /// Accepts only valid curves that the given model owns. Any exception while checking or
        /// cloning rejects the object instead of aborting Prepare.
        /// </summary>
        private static bool TryCreateCandidate(Model model, IGeoObject source,
            int selectionIndex, out Candidate candidate)
        {
            candidate = null;
            if (source == null || source.Owner != model)
                return false;
            ICurve curve = source as ICurve;
            if (curve == null)
                return false;

            try
            {
                if (!source.HasValidData())
                    return false;

                // Later merges overwrite the candidate's curve, so working on a clone leaves the
                // model's own curves untouched.
                ICurve clone = curve.Clone();
                IGeoObject cloneObject = clone as IGeoObject;
                if (cloneObject == null || !cloneObject.HasValidData())
                    return false;

                candidate = new Candidate();
                candidate.Curve = clone;
                candidate.Sources.Add(source);
                candidate.FirstSelectionIndex = selectionIndex;
                candidate.Extent = ((IOctTreeInsertable)cloneObject).GetExtent(0.0);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Sorts by minimum coordinate on the sweep axis. Each curve then absorbs later candidates
        /// until the next candidate starts beyond its reach. Surviving sets of two or more become
        /// replacements.
        /// </summary>
        private static void BuildGroupReplacements(List<Candidate> group,
            double tolerance, List<Replacement> replacements)
        {
            int sweepAxis = GetSweepAxis(group);
            group.Sort(delegate(Candidate left, Candidate right)
            {
                return GetMinimum(left.Extent, sweepAxis).CompareTo(
                    GetMinimum(right.Extent, sweepAxis));
            });

            // Candidates removed by a merge are gone from the list, so each remaining index is
            // either a chain start or already absorbed.
            for (int start = 0; start < group.Count; ++start)
            {
                Candidate current = group[start];
                bool changed;
                // A merge can enlarge the extent and bring new candidates into reach, so the
                // forward scan restarts until one full pass merges nothing.
                do
                {
                    changed = false;
                    double candidateLimit =
                        GetMaximum(current.Extent, sweepAxis) + tolerance;

                    for (int next = start + 1; next < group.Count; ++next)
                    {
                        Candidate candidate = group[next];
                        // Because the list is sorted by minimum, every later candidate also starts
                        // past the limit, which ends the scan.
                        if (GetMinimum(candidate.Extent, sweepAxis) > candidateLimit)
                            break;

                        ICurve unified;
                        if (!Interferes(current.Extent, candidate.Extent, tolerance) ||
                            !TryUnify(current.Curve, candidate.Curve, tolerance, out unified))
                        {
                            continue;
                        }

                        current.Curve = unified;
                        current.Sources.AddRange(candidate.Sources);
                        current.FirstSelectionIndex = Math.Min(
                            current.FirstSelectionIndex, candidate.FirstSelectionIndex);
                        current.Extent = ((IOctTreeInsertable)(unified as IGeoObject))
                            .GetExtent(0.0);
                        // next is always greater than start, so removing it leaves the current
                        // candidate's index valid.
                        group.RemoveAt(next);
                        changed = true;
                        break;
                    }
                }
                while (changed);

                // A chain that absorbed nothing still holds only its own source and is not
                // replaced.
                if (current.Sources.Count < 2)
                    continue;
                IGeoObject result = current.Curve as IGeoObject;
                if (result == null || !result.HasValidData())
                    continue;
                // Takes the source of the candidate the chain started from, which may not be the
                // earliest in selection order.
                IGeoObject first = GetFirstSource(current);

                result.CopyAttributes(first);
                result.IsVisible = first.IsVisible;
                replacements.Add(new Replacement
                {
                    Result = result,
                    Sources = current.Sources,
                    FirstSelectionIndex = current.FirstSelectionIndex
                });
            }
        }

        private static IGeoObject GetFirstSource(Candidate candidate)
        {
            return candidate.Sources[0];
        }

        /// <summary>
        /// Tries, in order: identical geometry; one curve lying inside the other's overlap;
        /// end-to-start overlap joined by trimming and fusing. Any other arrangement, or any
        /// exception, returns false.
        /// </summary>
        private static bool TryUnify(ICurve first, ICurve second,
            double tolerance, out ICurve unified)
        {
            unified = null;
            try
            {
                bool sameGeometry;
                if (Curves.SameGeometry(first, second, tolerance, out sameGeometry))
                {
                    unified = first.Clone();
                    return IsValid(unified);
                }

                double firstStart;
                double firstEnd;
                double secondStart;
                double secondEnd;
                if (!Curves.Overlapping(first, second, tolerance,
                        out firstStart, out firstEnd, out secondStart, out secondEnd))
                {
                    return false;
                }
                // Rejects overlaps that are only a point, so curves that just touch are not
                // merged.
                if (!HasPositiveOverlap(first, firstStart, firstEnd, tolerance))
                    return false;

                ICurve aligned = second.Clone();
                // The scalar product of the two tangents at the midpoints of the overlap. A
                // negative value means the curves run in opposite directions, so the clone of the
                // second curve is reversed and its overlap parameters are computed again.
                double firstDirection = first.DirectionAt((firstStart + firstEnd) * 0.5) *
                    aligned.DirectionAt((secondStart + secondEnd) * 0.5);
                if (firstDirection < 0.0)
                {
                    aligned.Reverse();
                    if (!Curves.Overlapping(first, aligned, tolerance,
                            out firstStart, out firstEnd, out secondStart, out secondEnd))
                    {
                        return false;
                    }
                }

                double firstLow = Math.Min(firstStart, firstEnd);
                double firstHigh = Math.Max(firstStart, firstEnd);
                double secondLow = Math.Min(secondStart, secondEnd);
                double secondHigh = Math.Max(secondStart, secondEnd);
                double firstParameterTolerance = GetParameterTolerance(first, tolerance);
                double secondParameterTolerance = GetParameterTolerance(aligned, tolerance);

                // The code treats parameters as 0 to 1. A flag is set when the overlap reaches
                // within the parameter tolerance of that end.
                bool firstStartTouches = firstLow <= firstParameterTolerance;
                bool firstEndTouches = firstHigh >= 1.0 - firstParameterTolerance;
                bool secondStartTouches = secondLow <= secondParameterTolerance;
                bool secondEndTouches = secondHigh >= 1.0 - secondParameterTolerance;

                // The overlap spans the whole second curve, so the first curve already contains
                // it.
                if (secondStartTouches && secondEndTouches)
                {
                    unified = first.Clone();
                    return IsValid(unified) && Covers(unified, first, aligned, tolerance);
                }
                if (firstStartTouches && firstEndTouches)
                {
                    unified = aligned.Clone();
                    return IsValid(unified) && Covers(unified, first, aligned, tolerance);
                }
                // The second curve starts inside the overlap at the first curve's end. Its part
                // beyond the overlap, from secondHigh to 1, is fused onto a copy of the first.
                // Example: overlap 0.8–1 on the first and 0–0.3 on the second leaves the second's
                // 0.3–1 to append.
                if (secondStartTouches && firstEndTouches)
                {
                    ICurve piece = aligned.Clone();
                    piece.Trim(secondHigh, 1.0);
                    unified = CurveJoinOperations.TryFuseNative(first.Clone(), piece, tolerance);
                }
                else if (firstStartTouches && secondEndTouches)
                {
                    ICurve piece = first.Clone();
                    piece.Trim(firstHigh, 1.0);
                    unified = CurveJoinOperations.TryFuseNative(aligned.Clone(), piece, tolerance);
                }

                // If no case matched, unified is still null and IsValid fails.
                return IsValid(unified) && Covers(unified, first, aligned, tolerance);
            }
            catch
            {
                unified = null;
                return false;
            }
        }

        /// <summary>
        /// Samples 17 evenly spaced parameters, 0, 1/16, … 1, on both inputs and requires the
        /// result to lie within four times the tolerance of each sample point.
        /// </summary>
        private static bool Covers(ICurve result, ICurve first,
            ICurve second, double tolerance)
        {
            double allowed = Math.Max(tolerance * 4.0, Precision.eps);
            const int sampleCount = 16;
            for (int sample = 0; sample <= sampleCount; ++sample)
            {
                double parameter = sample / (double)sampleCount;
                if (result.DistanceTo(first.PointAt(parameter)) > allowed ||
                    result.DistanceTo(second.PointAt(parameter)) > allowed)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Takes either the chord between the overlap's end points or the parameter span times the
        /// curve length as an estimate of the overlap's size. Either must exceed the tolerance.
        /// </summary>
        private static bool HasPositiveOverlap(ICurve curve,
            double from, double to, double tolerance)
        {
            if (Math.Abs(to - from) <= 1e-12)
                return false;

            return Geometry.Dist(curve.PointAt(from), curve.PointAt(to)) > tolerance ||
                Math.Abs(to - from) * Math.Abs(curve.Length) > tolerance;
        }

        /// <summary>
        /// Converts a length tolerance to a parameter tolerance, clamped to 1e-9 through 1e-4.
        /// Example: length 100 and tolerance 0.001 give 1e-5; tolerance 0.1 gives 1e-3, which is
        /// clamped to 1e-4.
        /// </summary>
        private static double GetParameterTolerance(ICurve curve, double tolerance)
        {
            double length = Math.Abs(curve.Length);
            if (!double.IsFinite(length) || length <= tolerance)
                return 1e-9;
            return Math.Max(1e-9, Math.Min(1e-4, tolerance / length));
        }

        private static bool IsValid(ICurve curve)
        {
            IGeoObject geo = curve as IGeoObject;
            return geo != null && geo.HasValidData();
        }

        /// <summary>
        /// Picks the axis along which the group's combined box is widest (0 = X, 1 = Y, 2 = Z). In
        /// a tie, X wins over Y and Z, and Y wins over Z. Equal spreads on all axes select X.
        /// </summary>
        private static int GetSweepAxis(List<Candidate> group)
        {
            double minX = double.MaxValue;
            double minY = double.MaxValue;
            double minZ = double.MaxValue;
            double maxX = double.MinValue;
            double maxY = double.MinValue;
            double maxZ = double.MinValue;
            for (int i = 0; i < group.Count; ++i)
            {
                BoundingCube extent = group[i].Extent;
                minX = Math.Min(minX, extent.Xmin);
                maxX = Math.Max(maxX, extent.Xmax);
                minY = Math.Min(minY, extent.Ymin);
                maxY = Math.Max(maxY, extent.Ymax);
                minZ = Math.Min(minZ, extent.Zmin);
                maxZ = Math.Max(maxZ, extent.Zmax);
            }

            double deltaX = maxX - minX;
            double deltaY = maxY - minY;
            double deltaZ = maxZ - minZ;
            if (deltaY > deltaX && deltaY >= deltaZ)
                return 1;
            if (deltaZ > deltaX && deltaZ > deltaY)
                return 2;
            return 0;
        }

        /// <summary>
        /// Maps the axis index from GetSweepAxis to a box bound; any other value reads X.
        /// </summary>
        private static double GetMinimum(BoundingCube extent, int axis)
        {
            switch (axis)
            {
                case 2: return extent.Zmin;
                case 1: return extent.Ymin;
                default: return extent.Xmin;
            }
        }

        private static double GetMaximum(BoundingCube extent, int axis)
        {
            switch (axis)
            {
                case 2: return extent.Zmax;
                case 1: return extent.Ymax;
                default: return extent.Xmax;
            }
        }

        /// <summary>
        /// True when the two boxes overlap or lie within the tolerance of each other on all three
        /// axes; this is only a cheap filter before TryUnify.
        /// </summary>
        private static bool Interferes(BoundingCube first,
            BoundingCube second, double tolerance)
        {
            return first.Xmin <= second.Xmax + tolerance &&
                first.Xmax + tolerance >= second.Xmin &&
                first.Ymin <= second.Ymax + tolerance &&
                first.Ymax + tolerance >= second.Ymin &&
                first.Zmin <= second.Zmax + tolerance &&
                first.Zmax + tolerance >= second.Zmin;
        }

        /// <summary>
        /// Mutable working state for one chain: the fused curve so far, its box, its lowest
        /// selection index and every original source absorbed into it.
        /// </summary>
        private sealed class Candidate
        {
            internal ICurve Curve;
            internal int FirstSelectionIndex;
            internal BoundingCube Extent;
            internal readonly List<IGeoObject> Sources = new List<IGeoObject>();
        }

        /// <summary>
        /// A finished merge, with the new curve and the sources it replaces.
        /// </summary>
        private sealed class Replacement
        {
            internal IGeoObject Result;
            internal List<IGeoObject> Sources;
            internal int FirstSelectionIndex;
        }
    }
}
