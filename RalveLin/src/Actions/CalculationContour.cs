/*
 * Turns a picked curve into a closed contour. A curve that is already closed is cloned as is.
 * Otherwise the accepted open candidate curves are indexed by their endpoints, and the walk goes
 * from the picked curve's end, curve to curve, until it returns to its start. The walk must be
 * unambiguous: every endpoint it meets must be shared by exactly two curves, and no curve may be
 * used twice. Visited curves are cloned and reversed as needed, then joined into a Path, and the
 * original curves are returned as sources.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions;

internal static class CalculationContour
{
    /// <summary>
    /// Counts as closed if flagged closed or if the endpoints coincide within Precision tolerance.
    /// </summary>
    internal static bool IsGeometricallyClosed(ICurve? curve) =>
        curve != null && (curve.IsClosed || Precision.IsEqual(curve.StartPoint, curve.EndPoint));

    internal static bool TryResolve(
        ICurve? picked,
        IEnumerable<IGeoObject>? candidates,
        Predicate<IGeoObject>? accept,
        out ICurve? contour) => TryResolveWithSources(picked, candidates, accept, out contour, out _);

    internal static bool TryResolveWithSources(
        ICurve? picked,
        IEnumerable<IGeoObject>? candidates,
        Predicate<IGeoObject>? accept,
        out ICurve? contour,
        out ICurve[] sources)
    {
        // Defaults set first, so every early false return leaves contour null and sources empty.
        contour = null;
        sources = Array.Empty<ICurve>();
        if (picked == null) return false;
        if (IsGeometricallyClosed(picked))
        {
            // A closed curve of non-finite or near-zero length is not a usable contour.
            if (!double.IsFinite(picked.Length) || picked.Length <= Precision.eps) return false;
            contour = picked.Clone();
            sources = new[] { picked };
            return true;
        }
        if (candidates == null) return false;

        var index = new EndpointIndex(picked.StartPoint);
        // Reference equality keeps equal-valued but distinct curves apart; the same reference
        // listed twice is indexed once.
        var open = new HashSet<ICurve>(ReferenceEqualityComparer.Instance);
        foreach (IGeoObject obj in candidates)
        {
            if (obj is not ICurve curve) continue;
            if (accept != null && !accept(obj)) continue;
            if (IsGeometricallyClosed(curve)) continue;
            if (open.Add(curve))
            {
                index.Add(curve.StartPoint, curve);
                index.Add(curve.EndPoint, curve);
            }
        }
        // The picked curve must itself be an accepted open candidate, or the walk has no valid
        // start.
        if (!open.Contains(picked)) return false;

        var used = new HashSet<ICurve>(ReferenceEqualityComparer.Instance) { picked };
        var paths = new List<ICurve> { picked.Clone() };
        GeoPoint start = picked.StartPoint;
        GeoPoint head = picked.EndPoint;
        ICurve current = picked;
        // The start must join exactly two curves: the picked one and the one that will close the
        // loop.
        if (index.At(start).Count != 2) return false;
        while (!Precision.IsEqual(start, head))
        {
            List<ICurve> endpointCurves = index.At(head);
            if (endpointCurves.Count != 2) return false;
            // Of the two curves at the head, take the one we did not arrive on.
            ICurve next = ReferenceEquals(endpointCurves[0], current) ? endpointCurves[1] : endpointCurves[0];
            // Meeting a used curve again means the chain loops without returning to start, so
            // resolution fails.
            if (!used.Add(next)) return false;
            ICurve oriented = next.Clone();
            // If the next curve ends at the head, its clone is reversed so it starts there. A
            // curve touching the head at neither end is rejected.
            if (Precision.IsEqual(next.EndPoint, head))
            {
                oriented.Reverse();
            }
            else if (!Precision.IsEqual(next.StartPoint, head))
            {
                return false;
            }
            paths.Add(oriented);
            head = oriented.EndPoint;
            current = next;
        }
        List<ICurve> startCurves = index.At(start);
        // The last curve walked and the picked curve must both meet at the start for the loop to
        // be closed.
        if (!startCurves.Contains(current) || !startCurves.Contains(picked)) return false;
        var joinedPath = GeoObject.Path.Construct();
        joinedPath.Set(paths.ToArray());
        contour = joinedPath;
        // Sources are the original curves, not the clones in the path.
        sources = used.ToArray();
        return IsGeometricallyClosed(contour);
    }

    /// <summary>
    /// Spatial hash of endpoints, with a cell size of Precision.eps measured from the picked
    /// curve's start.
    /// </summary>
    private sealed class EndpointIndex
    {
        private readonly GeoPoint origin;
        private readonly double tolerance = Precision.eps;
        /// <summary>
        /// Each entry keeps the exact point, so lookups can compare with IsEqual instead of by cell
        /// alone.
        /// </summary>
        private readonly Dictionary<(double x, double y, double z), List<(GeoPoint point, ICurve curve)>> cells = new();

        internal EndpointIndex(GeoPoint origin)
        {
            this.origin = origin;
        }

        private (double, double, double) Cell(GeoPoint point)
        {
            return (
                Math.Floor((point.x - origin.x) / tolerance),
                Math.Floor((point.y - origin.y) / tolerance),
                Math.Floor((point.z - origin.z) / tolerance));
        }

        internal void Add(GeoPoint point, ICurve curve)
        {
            (double x, double y, double z) cell = Cell(point);
            if (!cells.TryGetValue(cell, out List<(GeoPoint, ICurve)>? values))
            {
                cells[cell] = values = new List<(GeoPoint, ICurve)>();
            }
            values.Add((point, curve));
        }

        internal List<ICurve> At(GeoPoint point)
        {
            var result = new List<ICurve>();
            (double x, double y, double z) cell = Cell(point);
            // Scans the 3×3×3 neighbouring cells so that nearby points in a different cell are
            // still found. Example: a stored x offset of 1.2·eps falls in cell 1, and a query at
            // 0.9·eps falls in cell 0, so the neighbour scan reaches it.
            for (int x = -1; x <= 1; x++)
            {
                for (int y = -1; y <= 1; y++)
                {
                    for (int z = -1; z <= 1; z++)
                    {
                        if (!cells.TryGetValue((cell.x + x, cell.y + y, cell.z + z), out List<(GeoPoint, ICurve)>? values)) continue;
                        foreach ((GeoPoint candidate, ICurve curve) in values)
                        {
                            // Lists each curve only once, even if several of its stored entries
                            // match.
                            if (Precision.IsEqual(candidate, point) && !result.Contains(curve)) result.Add(curve);
                        }
                    }
                }
            }
            return result;
        }
    }
}
