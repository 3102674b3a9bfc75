/*
 * Finds the intersection curves of two NURBS patches, each limited to a uv rectangle, starting
 * from known points where the intersection meets the patch borders. Both entry points turn these
 * points into stations, each a 3D point with its uv on each surface. They march the intersection
 * from each boundary station in both directions with Trace, until it snaps to another boundary
 * station or leaves a rectangle, and keep branches until every boundary station ends some kept
 * branch (in TryTrace, exactly one). TryTrace also refines the points where branches cross or the
 * surfaces touch, and splits branches there. Both add the points they used to the caller's seed
 * list, and both return false without a result when coverage fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject;

/// <summary>
/// Holds no state; each call works only on its arguments and local lists, apart from appending to
/// the caller's seed list.
/// </summary>
internal static class NurbsIntersectionBranchTracer
{
    /// <summary>
    /// Diagnostics go to standard error, and only when the environment variable holds exactly "1";
    /// it is read on every call, so a change takes effect at once.
    /// </summary>
    private static void Log(string message)
    {
        if (Environment.GetEnvironmentVariable("IXVITO_TRACE_NURBS_BRANCHES") == "1")
            Console.Error.WriteLine("[NurbsBranches] " + message);
    }

    /// <summary>
    /// Builds the intersection from the seed points alone. First it takes whole edges of a's
    /// rectangle that coincide with an edge of b's rectangle, then it traces from the other seeds.
    /// It succeeds only if every seed ends some curve, and the curves are then split at each
    /// station lying inside them. There must be 3 to 16 seeds, and the list is extended in place on
    /// success.
    /// </summary>
    internal static bool TryTraceMissing(ISurface a, BoundingRect ba, ISurface b, BoundingRect bb,
        List<GeoPoint> seeds, out ICurve[] result)
    {
        result = null;
        if (!(a is NurbsSurface) || !(b is NurbsSurface) || seeds == null || seeds.Count < 3 || seeds.Count > 16)
            return false;

        double tolerance = Precision.eps;
        // Sorting by x, then y, then z fixes the order in which stations are traced, whatever the
        // order of the seeds; each station keeps the uv that PositionOf gives on both surfaces.
        var boundary = seeds.OrderBy(p => p.x).ThenBy(p => p.y).ThenBy(p => p.z)
            .Select(p => new Station(p, a.PositionOf(p), b.PositionOf(p))).ToList();
        // scale is the largest distance from the first seed, but at least 1, and Trace derives its
        // step sizes from it; for seeds spread 0.2 apart it stays 1.
        double scale = Math.Max(1.0, seeds.Max(p => p | seeds[0]));
        var chosen = new List<ICurve>();
        // Station has no equality of its own, so used, boundary and the == tests compare object
        // references and must hold the same instances.
        var used = new HashSet<Station>();
        var legacy = new List<ICurve>();
        // The four edges of b's uv rectangle as end-point pairs (left, right, bottom, top); their
        // 3D images in existing are the reference for shared edges.
        var corners = new[] {
            (new GeoPoint2D(bb.Left, bb.Bottom), new GeoPoint2D(bb.Left, bb.Top)),
            (new GeoPoint2D(bb.Right, bb.Bottom), new GeoPoint2D(bb.Right, bb.Top)),
            (new GeoPoint2D(bb.Left, bb.Bottom), new GeoPoint2D(bb.Right, bb.Bottom)),
            (new GeoPoint2D(bb.Left, bb.Top), new GeoPoint2D(bb.Right, bb.Top))
        };
        var existing = corners.Select(e => b.Make3dCurve(new Line2D(e.Item1, e.Item2))).ToArray();
        foreach (var ends in new[] {
            (new GeoPoint2D(ba.Left, ba.Bottom), new GeoPoint2D(ba.Left, ba.Top)),
            (new GeoPoint2D(ba.Right, ba.Bottom), new GeoPoint2D(ba.Right, ba.Top)),
            (new GeoPoint2D(ba.Left, ba.Bottom), new GeoPoint2D(ba.Right, ba.Bottom)),
            (new GeoPoint2D(ba.Left, ba.Top), new GeoPoint2D(ba.Right, ba.Top))
        })
        {
            // An edge of a is only considered if both of its 3D end points are seeds, and two
            // different ones.
            var start = boundary.FirstOrDefault(s => (s.P | a.PointAt(ends.Item1)) <= tolerance);
            var end = boundary.FirstOrDefault(s => (s.P | a.PointAt(ends.Item2)) <= tolerance);
            if (start == null || end == null || start == end)
                continue;
            var edge = a.Make3dCurve(new Line2D(ends.Item1, ends.Item2));
            // The edge is kept only if it matches one of b's edges in either direction, with both
            // end points within tolerance and 65 samples of each curve lying on the other, so the
            // two surfaces share that whole edge.
            if (!existing.Any(other => ((edge.StartPoint | other.StartPoint) <= tolerance
                    && (edge.EndPoint | other.EndPoint) <= tolerance
                || (edge.StartPoint | other.EndPoint) <= tolerance
                    && (edge.EndPoint | other.StartPoint) <= tolerance)
                && Enumerable.Range(0, 65).All(k => other.DistanceTo(edge.PointAt(k / 64.0)) <= tolerance
                    && edge.DistanceTo(other.PointAt(k / 64.0)) <= tolerance)))
                continue;
            // chosen only serves to skip seeds lying on an accepted edge in the loop below; legacy
            // collects every curve that is returned.
            chosen.Add(edge);
            legacy.Add(edge);
            used.Add(start);
            used.Add(end);
        }

        // boundary can grow during the loop, because trace ends that were not seeds are appended
        // and then traced from as well; the count check ends the loop once it exceeds 16.
        for (int i = 0; i < boundary.Count && boundary.Count <= 16; i++)
        {
            var station = boundary[i];
            // Seeds on an accepted shared edge are already covered and are not traced from.
            if (chosen.Any(c => c.DistanceTo(station.P) <= tolerance))
                continue;
            // The cross product of the two normals gives the direction of the intersection; where
            // it vanishes the surfaces touch and there is no direction to march in, so the seed is
            // skipped.
            GeoVector cross = a.GetNormal(station.A) ^ b.GetNormal(station.B);
            if (cross.IsNullVector())
                continue;
            // Both orientations are traced; a branch found a second time, from its other end, is
            // dropped by the end-point check below.
            foreach (double sign in new double[] { 1.0, -1.0 })
            {
                if (!Trace(a, ba, b, bb, station, sign * cross.Normalized, boundary, scale, tolerance,
                    out List<Station> stations, out Station endStation, out List<GeoPoint> junctions))
                    continue;
                Log($"missing trace {station.P} -> {endStation.P} stations={stations.Count}");
                if (!boundary.Contains(endStation))
                    boundary.Add(endStation);
                // A branch whose ends match an existing curve's ends, in either order, counts as
                // already present and adds nothing.
                if (!legacy.Any(c => (c.StartPoint | station.P) <= tolerance
                    && (c.EndPoint | endStation.P) <= tolerance
                    || (c.EndPoint | station.P) <= tolerance
                    && (c.StartPoint | endStation.P) <= tolerance))
                {
                    var candidate = new InterpolatedDualSurfaceCurve(a, ba, b, bb,
                        stations.Select(s => s.P).ToList(), stations.Select(s => s.A).ToList(),
                        stations.Select(s => s.B).ToList(), true);
                    legacy.Add(candidate);
                    used.Add(station);
                    used.Add(endStation);
                }
            }
        }

        // Success needs at least one curve, and every boundary station, including trace ends added
        // above, must end some curve; used only ever holds boundary stations, so equal counts mean
        // all are covered.
        if (legacy.Count == 0 || used.Count != boundary.Count)
            return false;

        // The caller's seed list gains each boundary point it lacks, such as the points where
        // traces met the border without a seed there.
        foreach (var station in boundary)
            if (!seeds.Any(p => (p | station.P) <= tolerance))
                seeds.Add(station.P);

        var curves = new List<ICurve>();
        foreach (ICurve curve in legacy)
        {
            // Parameters 0 and 1 bound each curve, and the interior parameters of stations lying
            // on it become cut points: a station at 0.4 gives the set {0, 0.4, 1} and the pieces
            // [0, 0.4] and [0.4, 1].
            var parameters = new SortedSet<double> { 0.0, 1.0 };
            foreach (Station station in boundary)
            {
                if ((station.P | curve.StartPoint) <= tolerance || (station.P | curve.EndPoint) <= tolerance)
                    continue;
                double parameter = curve.PositionOf(station.P);
                // A station counts as on the curve only if its parameter from PositionOf maps back
                // to the station within tolerance.
                if (parameter > 0.0 && parameter < 1.0 && (curve.PointAt(parameter) | station.P) <= tolerance)
                    parameters.Add(parameter);
            }
            double[] splits = parameters.ToArray();
            for (int k = 1; k < splits.Length; k++)
            {
                ICurve part;
                // With no cut points the curve itself is returned, not a trimmed copy.
                if (splits.Length == 2)
                    part = curve;
                else
                {
                    part = curve.Clone();
                    part.Trim(splits[k - 1], splits[k]);
                }
                // A piece whose ends match a kept piece in either order, and whose 17 samples all
                // lie on it, is dropped as a duplicate.
                bool duplicate = curves.Any(c => ((c.StartPoint | part.StartPoint) <= tolerance
                        && (c.EndPoint | part.EndPoint) <= tolerance
                    || (c.EndPoint | part.StartPoint) <= tolerance
                        && (c.StartPoint | part.EndPoint) <= tolerance)
                    && Enumerable.Range(0, 17).All(n => c.DistanceTo(part.PointAt(n / 16.0)) <= tolerance));
                if (!duplicate)
                    curves.Add(part);
            }
        }
        result = curves.ToArray();
        return true;
    }

    /// <summary>
    /// Rebuilds a set of existing curves when at least two of them overlap. It gathers boundary
    /// stations from the seeds, the curve ends and the rectangle corners, and traces all branches.
    /// It then picks branches so that each boundary station is covered once, refines their
    /// junctions and splits the branches there. It fails unless every point of the existing curves
    /// lies on a chosen branch.
    /// </summary>
    internal static bool TryTrace(ISurface a, BoundingRect ba, ISurface b, BoundingRect bb,
        List<GeoPoint> seeds, List<ICurve> legacy, out ICurve[] result)
    {
        result = null;
        if (!(a is NurbsSurface) || !(b is NurbsSurface) || seeds == null || seeds.Count < 4 || legacy.Count < 2)
            return false;
        double tolerance = Precision.eps;
        bool overlap = false;
        // Two curves overlap when they share an end point and at least two of seven interior
        // samples of one (at 1/8 to 7/8) lie on the other; the loops stop at the first such pair.
        for (int i = 0; i < legacy.Count && !overlap; i++)
            for (int j = i + 1; j < legacy.Count && !overlap; j++)
            {
                ICurve c = legacy[i], d = legacy[j];
                bool adjacent = (c.StartPoint | d.StartPoint) < tolerance
                    || (c.StartPoint | d.EndPoint) < tolerance
                    || (c.EndPoint | d.StartPoint) < tolerance
                    || (c.EndPoint | d.EndPoint) < tolerance;
                if (!adjacent)
                    continue;
                int matches = 0;
                for (int k = 1; k < 8; k++)
                    if (d.DistanceTo(c.PointAt(k / 8.0)) < tolerance)
                        matches++;
                if (matches >= 2)
                    overlap = true;
            }
        if (!overlap)
            return false;
        Log($"overlap legacy={legacy.Count} seeds={seeds.Count}");

        var boundary = new List<Station>();
        var searchPoints = new List<GeoPoint>();
        // Corners of a's rectangle that lie on b inside b's rectangle, and corners of b's
        // rectangle that lie on a inside a's, become extra candidates, since an intersection can
        // end at a corner that is not among the seeds.
        foreach (double u in new[] { ba.Left, ba.Right })
            foreach (double v in new[] { ba.Bottom, ba.Top })
            {
                GeoPoint p = a.PointAt(new GeoPoint2D(u, v));
                GeoPoint2D q = b.PositionOf(p);
                if (Inside(q, bb) && (b.PointAt(q) | p) <= tolerance)
                    searchPoints.Add(p);
            }
        foreach (double u in new[] { bb.Left, bb.Right })
            foreach (double v in new[] { bb.Bottom, bb.Top })
            {
                GeoPoint p = b.PointAt(new GeoPoint2D(u, v));
                GeoPoint2D q = a.PositionOf(p);
                if (Inside(q, ba) && (a.PointAt(q) | p) <= tolerance)
                    searchPoints.Add(p);
            }
        // Candidates are the seeds, the ends of the existing curves and those corners; one is kept
        // when it lies on the border of either rectangle and no kept station is within tolerance
        // of it.
        foreach (GeoPoint p in seeds.Concat(legacy.SelectMany(c => new[] { c.StartPoint, c.EndPoint }))
            .Concat(searchPoints))
        {
            var s = new Station(p, a.PositionOf(p), b.PositionOf(p));
            Log($"candidate {p} uv={s.A}/{s.B} bounds={ba.Left:R},{ba.Bottom:R},{ba.Right:R},{ba.Top:R}/{bb.Left:R},{bb.Bottom:R},{bb.Right:R},{bb.Top:R}");
            if ((OnBoundary(a, s.A, ba, tolerance) || OnBoundary(b, s.B, bb, tolerance))
                && !boundary.Any(e => (e.P | p) < tolerance))
                boundary.Add(s);
        }
        Log($"boundary={boundary.Count}");
        // Between 3 and 16 boundary stations are required, which also limits the backtracking
        // search below.
        if (boundary.Count < 3 || boundary.Count > 16)
            return false;

        boundary = boundary.OrderBy(s => s.P.x).ThenBy(s => s.P.y).ThenBy(s => s.P.z).ToList();
        var candidates = new List<(Station First, Station Last, ICurve Curve, List<GeoPoint> Junctions,
            List<Station> Stations)>();
        double scale = Math.Max(1.0, seeds.Max(p => p | seeds[0]));
        for (int i = 0; i < boundary.Count && boundary.Count <= 16; i++)
        {
            Station station = boundary[i];
            // Unlike TryTraceMissing, a boundary station where the surfaces touch aborts the whole
            // attempt instead of being skipped.
            GeoVector cross = a.GetNormal(station.A) ^ b.GetNormal(station.B);
            if (cross.IsNullVector())
                return false;
            foreach (double sign in new[] { 1.0, -1.0 })
            {
                // Every successful trace becomes a candidate, so a branch is usually listed once
                // from each end; Search picks among them.
                if (!Trace(a, ba, b, bb, station, sign * cross.Normalized, boundary, scale, tolerance,
                    out List<Station> stations, out Station end, out List<GeoPoint> branchJunctions))
                {
                    Log($"trace failed start={station.P} sign={sign} count={stations.Count}");
                    continue;
                }
                Log($"trace success start={station.P} end={end.P} count={stations.Count} junctions={branchJunctions.Count}");
                // A trace may end at a new border crossing; it is appended so Search has to cover
                // it, and the loop traces from it too.
                if (!boundary.Contains(end))
                    boundary.Add(end);
                var curve = new InterpolatedDualSurfaceCurve(a, ba, b, bb,
                    stations.Select(s => s.P).ToList(), stations.Select(s => s.A).ToList(),
                    stations.Select(s => s.B).ToList(), true);
                candidates.Add((station, end, curve, branchJunctions, stations));
            }
        }
        // Re-sorting puts appended trace ends into the same x, y, z order, which sets the order in
        // which Search picks stations.
        boundary = boundary.OrderBy(s => s.P.x).ThenBy(s => s.P.y).ThenBy(s => s.P.z).ToList();

        var chosen = new List<int>();
        var used = new HashSet<Station>();
        int attempts = 0;
        // Without a set of candidates that ends at each boundary station exactly once, the attempt
        // fails.
        if (!Search())
            return false;
        var traced = chosen.Select(i => candidates[i].Curve).ToList();
        var junctions = chosen.SelectMany(i => candidates[i].Junctions).ToList();
        // Only branches passing a point where the surfaces touch (reported by Trace as critical)
        // are handled here; without such a point the attempt fails.
        if (junctions.Count == 0)
            return false;
        var refined = new List<GeoPoint>();
        var junctionMap = new Dictionary<GeoPoint, GeoPoint>();
        // Each junction is first refined as a point where the surfaces touch. Otherwise it is
        // refined as the crossing of two traced branches, and the last pair that succeeds wins.
        // Refined points within tolerance of each other are merged, and junctionMap sends each
        // original junction to its merged point.
        foreach (GeoPoint original in junctions)
        {
            GeoPoint p = original;
            if (TryRefineSingularity(a, b, original, tolerance, out GeoPoint singular))
                p = singular;
            else
                for (int i = 0; i < traced.Count; i++)
                    for (int j = i + 1; j < traced.Count; j++)
                        if (TryRefineCrossing(traced[i], traced[j], original, tolerance, out GeoPoint refinedCrossing))
                            p = refinedCrossing;
            if (!refined.Any(r => (r | p) <= tolerance))
                refined.Add(p);
            junctionMap[original] = refined.OrderBy(r => (r | p)).First();
        }
        junctions = refined;
        // Every existing curve must be reproduced: its base points, or 33 samples for other curve
        // types, must each lie within tolerance of some traced branch, or the attempt fails.
        foreach (var c in legacy)
            foreach (GeoPoint p in c is InterpolatedDualSurfaceCurve d
                ? d.BasePoints
                : Enumerable.Range(0, 33).Select(k => c.PointAt(k / 32.0)))
                if (!traced.Any(existing => existing.DistanceTo(p) <= tolerance))
                {
                    Log($"station uncovered p={p} distance={traced.Min(existing => existing.DistanceTo(p))}");
                    return false;
                }
        foreach (GeoPoint p in junctions.Concat(boundary.Select(s => s.P)))
            if (!seeds.Any(s => (s | p) <= tolerance))
                seeds.Add(p);

        var curves = new List<ICurve>();
        // Each chosen branch is rebuilt from its own stations, with the refined junctions put in
        // place of the originals, and is cut at every junction it passes.
        foreach (int index in chosen)
        {
            var stations = new List<Station>(candidates[index].Stations);
            for (int i = 0; i < stations.Count; i++)
                if (junctionMap.TryGetValue(stations[i].P, out GeoPoint p))
                    stations[i] = new Station(p, a.PositionOf(p), b.PositionOf(p));
            // Walking backwards lets RemoveAt drop the later of two nearly equal neighbours
            // without shifting the stations still to be checked.
            for (int i = stations.Count - 2; i >= 0; i--)
                if ((stations[i].P | stations[i + 1].P) <= tolerance * 0.01)
                    stations.RemoveAt(i + 1);
            ICurve path = candidates[index].Curve;
            var inserted = new List<(double Parameter, Station Station)>();
            // A junction not yet among the stations is placed by curve parameter when PositionOf
            // finds it on the branch. Otherwise it is placed by projecting it onto the station
            // polyline and confirming the result with Solve.
            foreach (GeoPoint point in junctions)
            {
                if (stations.Any(s => (s.P | point) <= tolerance))
                    continue;
                double parameter = path.PositionOf(point);
                if (parameter > 0.0 && parameter < 1.0
                    && (path.PointAt(parameter) | point) <= tolerance)
                {
                    inserted.Add((parameter, new Station(point, a.PositionOf(point), b.PositionOf(point))));
                    continue;
                }
                for (int i = 1; i < stations.Count; i++)
                {
                    Station before = stations[i - 1], after = stations[i];
                    GeoVector segment = after.P - before.P;
                    double squareLength = segment * segment;
                    if (squareLength <= 0.0)
                        continue;
                    // f places the junction's projection along this segment, 0 at before and 1 at
                    // after; only strictly interior projections are tried.
                    double f = (point - before.P) * segment / squareLength;
                    if (f <= 0.0 || f >= 1.0)
                        continue;
                    var projection = new Station(before.P + f * segment,
                        before.A + f * (after.A - before.A), before.B + f * (after.B - before.B));
                    // The projection must lie within tolerance, or within 5% of the segment
                    // length, of the junction. Solve, started from the linear blend of both uv
                    // pairs, must then land within tolerance of the junction.
                    if ((projection.P | point) > Math.Max(tolerance, Math.Sqrt(squareLength) * 0.05)
                        || !Solve(a, b, projection, point, segment.Normalized, tolerance, out Station exact)
                        || (exact.P | point) > tolerance)
                        continue;
                    // The parameter counts segments evenly: f = 0.5 between stations 3 and 4 of an
                    // 11-station branch gives (3 + 0.5) / 10 = 0.35.
                    inserted.Add(((i - 1 + f) / (candidates[index].Stations.Count - 1),
                        new Station(point, a.PositionOf(point), b.PositionOf(point))));
                    break;
                }
            }
            // Inserting from the highest parameter down keeps the lower insertion indices valid; a
            // parameter of 0.35 with 11 original stations goes to index 1 + floor(3.5) = 4.
            foreach (var junction in inserted.OrderByDescending(s => s.Parameter))
                stations.Insert(Math.Min(stations.Count - 1, 1 + (int)Math.Floor(junction.Parameter
                    * (candidates[index].Stations.Count - 1))), junction.Station);
            // The branch is cut at each station that matches a junction and at its last station,
            // and neighbouring pieces share the cut station: stations 0 to 9 with a junction at 4
            // give pieces 0 to 4 and 4 to 9.
            int start = 0;
            for (int k = 1; k < stations.Count; k++)
                if (k == stations.Count - 1 || junctions.Any(p => (p | stations[k].P) <= tolerance))
                {
                    var part = stations.GetRange(start, k - start + 1);
                    curves.Add(new InterpolatedDualSurfaceCurve(a, ba, b, bb,
                        part.Select(s => s.P).ToList(), part.Select(s => s.A).ToList(),
                        part.Select(s => s.B).ToList(), true));
                    start = k;
                }
        }
        result = curves.ToArray();
        if (Environment.GetEnvironmentVariable("IXVITO_TRACE_NURBS_BRANCHES") == "1")
            Console.Error.WriteLine($"[NurbsBranches] traced={traced.Count} boundary={boundary.Count} junctions={junctions.Count}");
        return true;

        // Backtracking exact cover: the first unused boundary station must end the next picked
        // candidate, whose other end must be unused too. attempts caps the total number of calls,
        // across all backtracking, at 4096.
        bool Search()
        {
            if (++attempts > 4096)
                return false;
            Station next = boundary.FirstOrDefault(s => !used.Contains(s));
            if (next == null)
                return true;
            for (int i = 0; i < candidates.Count; i++)
            {
                var item = candidates[i];
                // If a choice leads to no cover, it is undone and its ends are released before the
                // next candidate is tried.
                if ((item.First != next && item.Last != next) || used.Contains(item.First)
                    || used.Contains(item.Last))
                    continue;
                used.Add(item.First);
                used.Add(item.Last);
                chosen.Add(i);
                if (Search())
                    return true;
                chosen.RemoveAt(chosen.Count - 1);
                used.Remove(item.First);
                used.Remove(item.Last);
            }
            return false;
        }
    }

    /// <summary>
    /// Compares in 3D, not in uv: the point is on the border when it equals the point with the same
    /// other parameter on one of the four edges, so a uv away from an edge still counts if it maps
    /// to that edge's 3D point.
    /// </summary>
    private static bool OnBoundary(ISurface surface, GeoPoint2D uv, BoundingRect bounds, double tolerance)
    {
        GeoPoint p = surface.PointAt(uv);
        return (p | surface.PointAt(new GeoPoint2D(bounds.Left, uv.y))) <= tolerance
            || (p | surface.PointAt(new GeoPoint2D(bounds.Right, uv.y))) <= tolerance
            || (p | surface.PointAt(new GeoPoint2D(uv.x, bounds.Bottom))) <= tolerance
            || (p | surface.PointAt(new GeoPoint2D(uv.x, bounds.Top))) <= tolerance;
    }

    /// <summary>
    /// Looks for a point where the surfaces meet and touch, using Gauss-Newton on the four uv
    /// values with six residuals: the 3D gap and the cross product of the unit normals. It succeeds
    /// only if the squared residual falls below 1e-20 within 30 steps and the point lies within 10
    /// tolerances of the seed.
    /// </summary>
    private static bool TryRefineSingularity(ISurface a, ISurface b, GeoPoint seed,
        double tolerance, out GeoPoint result)
    {
        result = seed;
        GeoPoint2D seedA = a.PositionOf(seed), seedB = b.PositionOf(seed);
        var p = new[] { seedA.x, seedA.y, seedB.x, seedB.y };
        // The normal residual has no unit; scaling it by the longer parameter derivative of a
        // brings it to the same order of size as the position gap.
        double lengthScale = Math.Max(a.UDirection(seedA).Length, a.VDirection(seedA).Length);
        double[] Residual(double[] x)
        {
            var ua = new GeoPoint2D(x[0], x[1]);
            var ub = new GeoPoint2D(x[2], x[3]);
            var position = a.PointAt(ua) - b.PointAt(ub);
            var normal = lengthScale * (a.GetNormal(ua).Normalized ^ b.GetNormal(ub).Normalized);
            return new[] { position.x, position.y, position.z, normal.x, normal.y, normal.z };
        }
        for (int iteration = 0; iteration < 30; iteration++)
        {
            double[] r = Residual(p);
            double value = r.Sum(v => v * v);
            if (value < 1e-20)
            {
                result = new GeoPoint(a.PointAt(new GeoPoint2D(p[0], p[1])),
                    b.PointAt(new GeoPoint2D(p[2], p[3])));
                Log($"singular root {seed} -> {result} residual={Math.Sqrt(value):R}");
                return (result | seed) <= 10 * tolerance;
            }
            var jacobian = new MathNet.Numerics.LinearAlgebra.Double.DenseMatrix(6, 4);
            for (int column = 0; column < 4; column++)
            {
                // Central differences use a step relative to the parameter's size, never below
                // 1e-6.
                double h = 1e-6 * Math.Max(1.0, Math.Abs(p[column]));
                var before = (double[])p.Clone(); var after = (double[])p.Clone();
                before[column] += h; after[column] -= h;
                double[] rb = Residual(before), ra = Residual(after);
                for (int row = 0; row < 6; row++)
                    jacobian[row, column] = (rb[row] - ra[row]) / (2.0 * h);
            }
            MathNet.Numerics.LinearAlgebra.Vector<double> step;
            try
            {
                // The 6-by-4 system is solved in the least-squares sense by a thin QR; a failing
                // factorisation ends the search.
                step = jacobian.QR(MathNet.Numerics.LinearAlgebra.Factorization.QRMethod.Thin)
                    .Solve(MathNet.Numerics.LinearAlgebra.Double.DenseVector.OfEnumerable(r.Select(v => -v)));
            }
            catch
            {
                return false;
            }
            bool accepted = false;
            // The step is halved until the squared residual decreases, at most 12 tries, down to
            // 0.5^11 of the full step; no decrease means failure.
            for (int half = 0; half < 12; half++)
            {
                double[] q = p.Select((v, i) => v + Math.Pow(0.5, half) * step[i]).ToArray();
                if (q.Any(v => !double.IsFinite(v)))
                    return false;
                if (Residual(q).Sum(v => v * v) < value)
                {
                    p = q;
                    accepted = true;
                    break;
                }
            }
            if (!accepted)
                return false;
        }
        return false;
    }

    /// <summary>
    /// Finds the closest points of two curves near seed by Gauss-Newton on their two parameters. It
    /// returns their midpoint when the gap is under a hundredth of tolerance and the midpoint lies
    /// within 10 tolerances of seed.
    /// </summary>
    private static bool TryRefineCrossing(ICurve first, ICurve second, GeoPoint seed,
        double tolerance, out GeoPoint result)
    {
        // For an interpolated curve, the start parameter comes from projecting seed onto the
        // polyline of its base points, with each segment taking an equal share of [0, 1]; other
        // curves use PositionOf.
        double GuideParameter(ICurve curve)
        {
            if (curve is not InterpolatedDualSurfaceCurve dual)
                return curve.PositionOf(seed);
            GeoPoint[] pts = dual.BasePoints;
            double best = double.MaxValue, parameter = 0.0;
            for (int i = 1; i < pts.Length; i++)
            {
                GeoVector d = pts[i] - pts[i - 1];
                double q = d * d;
                if (q <= 0.0)
                    continue;
                double f = Math.Clamp((seed - pts[i - 1]) * d / q, 0.0, 1.0);
                GeoPoint projected = pts[i - 1] + f * d;
                double distance = seed | projected;
                if (distance < best)
                {
                    best = distance;
                    parameter = (i - 1 + f) / (pts.Length - 1);
                }
            }
            return parameter;
        }

        result = seed;
        double t1 = GuideParameter(first), t2 = GuideParameter(second);
        if (t1 < 0.0 || t1 > 1.0 || t2 < 0.0 || t2 > 1.0)
            return false;
        for (int iteration = 0; iteration < 20; iteration++)
        {
            GeoPoint p1 = first.PointAt(t1), p2 = second.PointAt(t2);
            GeoVector gap = p1 - p2;
            double h = 1e-5;
            // Central differences are shortened to one side at the ends of [0, 1].
            GeoVector d1 = (1.0 / (Math.Min(1.0, t1 + h) - Math.Max(0.0, t1 - h)))
                * (first.PointAt(Math.Min(1.0, t1 + h)) - first.PointAt(Math.Max(0.0, t1 - h)));
            GeoVector d2 = (1.0 / (Math.Min(1.0, t2 + h) - Math.Max(0.0, t2 - h)))
                * (second.PointAt(Math.Min(1.0, t2 + h)) - second.PointAt(Math.Max(0.0, t2 - h)));
            // det equals a·c times the squared sine of the angle between the tangents, so tangents
            // closer to parallel than a sine of 1e-4 give no crossing.
            double a = d1 * d1, b = d1 * d2, c = d2 * d2;
            double det = a * c - b * b;
            if (det <= a * c * 1e-8)
                return false;
            if (gap.Length < tolerance * 0.01)
            {
                result = new GeoPoint(p1, p2);
                Log($"refined crossing {seed} -> {result} gap={gap.Length:R}");
                return (result | seed) < tolerance * 10.0;
            }
            // ra and rb are the gap's components along the two tangents, and the update solves the
            // 2-by-2 normal equations; parameters are clamped to [0, 1].
            double ra = d1 * gap, rb = d2 * gap;
            t1 = Math.Clamp(t1 + (-c * ra + b * rb) / det, 0.0, 1.0);
            t2 = Math.Clamp(t2 + (-b * ra + a * rb) / det, 0.0, 1.0);
        }
        return false;
    }

    private static bool Inside(GeoPoint2D uv, BoundingRect bounds) =>
        bounds.ContainsEps(uv, -1e-10);

    /// <summary>
    /// Corrects a guessed station onto the intersection with TryRefineStation. The result is
    /// accepted only if both surfaces reach the point within tolerance and the point lies within
    /// tolerance of the plane through planePoint perpendicular to direction.
    /// </summary>
    private static bool Solve(ISurface a, ISurface b, Station guess, GeoPoint planePoint,
        GeoVector direction, double tolerance, out Station result)
    {
        result = null;
        GeoPoint2D ua = guess.A, ub = guess.B;
        if (!InterpolatedDualSurfaceCurve.TryRefineStation(a, b, planePoint, direction, ref ua, ref ub,
            out GeoPoint p, 1e-12))
            return false;
        if ((a.PointAt(ua) | p) > tolerance || (b.PointAt(ub) | p) > tolerance
            || Math.Abs((p - planePoint) * direction) > tolerance)
            return false;
        result = new Station(p, ua, ub);
        return true;
    }

    /// <summary>
    /// Locates the border crossing between before, which must be inside both rectangles, and after,
    /// which is outside one. It bisects on the midpoints of the 3D points and both uv pairs,
    /// solving each midpoint back onto the intersection, until the pair is a hundredth of tolerance
    /// apart or after 50 halvings. The inside end is then polished.
    /// </summary>
    private static bool BoundaryStation(ISurface a, BoundingRect ba, ISurface b, BoundingRect bb,
        Station before, Station after, GeoVector direction, double tolerance, out Station result)
    {
        result = null;
        if (!Inside(before.A, ba) || !Inside(before.B, bb))
            return false;
        for (int i = 0; i < 50 && (before.P | after.P) > tolerance * 0.01; i++)
        {
            var guess = new Station(new GeoPoint(before.P, after.P),
                new GeoPoint2D(before.A, after.A), new GeoPoint2D(before.B, after.B));
            if (!Solve(a, b, guess, guess.P, direction, tolerance, out Station root))
                return false;
            if (Inside(root.A, ba) && Inside(root.B, bb))
                before = root;
            else
                after = root;
        }
        result = PolishBoundaryJunction(a, ba, b, before, tolerance);
        return true;
    }

    /// <summary>
    /// Tries each edge of a's rectangle in turn: left, right, bottom, top. It bisects near the
    /// station for a sign change of (nA × nB) · edge tangent, that is, where the intersection
    /// direction is perpendicular to the edge. The first edge giving a point that also lies on b
    /// wins; otherwise the station is returned unchanged.
    /// </summary>
    private static Station PolishBoundaryJunction(ISurface a, BoundingRect ba, ISurface b, Station station,
        double tolerance)
    {
        foreach (int edge in Enumerable.Range(0, 4))
        {
            bool fixedU = edge < 2;
            double fixedValue = edge == 0 ? ba.Left : edge == 1 ? ba.Right : edge == 2 ? ba.Bottom : ba.Top;
            GeoPoint2D At(double q) => fixedU
                ? new GeoPoint2D(fixedValue, ba.Bottom + q * ba.Height)
                : new GeoPoint2D(ba.Left + q * ba.Width, fixedValue);
            double Value(double q)
            {
                // Value is NaN where the edge point lies off b by more than a hundredth of
                // tolerance, which rejects the bracket or stops the bisection.
                GeoPoint2D ua = At(q), ub = b.PositionOf(a.PointAt(ua));
                if ((b.PointAt(ub) | a.PointAt(ua)) > tolerance * 0.01)
                    return double.NaN;
                GeoVector tangent = fixedU ? a.VDirection(ua) : a.UDirection(ua);
                return (a.GetNormal(ua) ^ b.GetNormal(ub)) * tangent.Normalized;
            }
            double q0 = fixedU ? (station.A.y - ba.Bottom) / ba.Height : (station.A.x - ba.Left) / ba.Width;
            if (q0 < 0.0 || q0 > 1.0 || (a.PointAt(At(q0)) | station.P) > tolerance)
                continue;
            double scale = (fixedU ? ba.Height * a.VDirection(At(q0)) : ba.Width * a.UDirection(At(q0))).Length;
            if (scale <= 0.0)
                continue;
            // window turns 100 tolerances of 3D length into edge parameter, since scale is the 3D
            // length per unit of q: on an edge 50 long, it is 2·tolerance in q on each side.
            double window = 100.0 * tolerance / scale;
            double lower = Math.Max(0.0, q0 - window), upper = Math.Min(1.0, q0 + window);
            double lowerValue = Value(lower), upperValue = Value(upper);
            if (!double.IsFinite(lowerValue) || !double.IsFinite(upperValue) || lowerValue * upperValue >= 0.0)
                continue;
            // The bisection keeps the sign change bracketed and stops once the bracket is under
            // 1e-10 in 3D, or after 50 halvings.
            for (int i = 0; i < 50 && (upper - lower) * scale > 1e-10; i++)
            {
                double middle = 0.5 * (lower + upper), middleValue = Value(middle);
                if (!double.IsFinite(middleValue))
                    break;
                if (lowerValue * middleValue > 0.0)
                {
                    lower = middle;
                    lowerValue = middleValue;
                }
                else
                    upper = middle;
            }
            GeoPoint2D ua2 = At(0.5 * (lower + upper));
            GeoPoint p = a.PointAt(ua2);
            GeoPoint2D ub2 = b.PositionOf(p);
            if ((p | b.PointAt(ub2)) <= tolerance * 0.01)
                return new Station(p, ua2, ub2);
        }
        return station;
    }

    /// <summary>
    /// Marches along the intersection from start until it snaps to another boundary station or
    /// leaves a rectangle. stations holds the path, end its last station, and critical the points
    /// where the direction flipped sign. Returns false when no step can be made, or after 4096
    /// steps.
    /// </summary>
    private static bool Trace(ISurface a, BoundingRect ba, ISurface b, BoundingRect bb, Station start,
        GeoVector direction, List<Station> boundary, double scale, double tolerance,
        out List<Station> stations, out Station end, out List<GeoPoint> critical)
    {
        stations = new List<Station> { start };
        critical = new List<GeoPoint>();
        end = null;
        // The first step is at most a hundredth of scale and an eighth of the distance to the
        // nearest other boundary station, so the march cannot jump over an end point near its
        // start: for scale 1 and a nearest station 0.4 away it is min(0.01, 0.05) = 0.01.
        double minimum = Math.Min(scale / 100, boundary.Where(s => s != start).Min(s => s.P | start.P) / 8);
        double epsilon = Math.Max(tolerance * 0.1, scale * 1e-10);
        double maximum = scale / 40;
        Station current = start;
        for (int iteration = 0; iteration < 4096; iteration++)
        {
            // A boundary station at most two steps ahead and close to the march direction (cosine
            // above 0.95) ends the trace if the intersection direction there is near the current
            // one or undefined, and if Solve started at that station stays on it.
            foreach (Station endpoint in boundary)
            {
                if (endpoint == start)
                    continue;
                GeoVector target = endpoint.P - current.P;
                double distance = target.Length;
                if (distance <= 2 * minimum && distance > tolerance
                    && target.Normalized * direction > 0.95)
                {
                    GeoVector targetCross = a.GetNormal(endpoint.A) ^ b.GetNormal(endpoint.B);
                    if (!(targetCross.Length > 1e-8 && Math.Abs(targetCross.Normalized * direction) < 0.9)
                        && Solve(a, b, new Station(endpoint.P, endpoint.A, endpoint.B), endpoint.P,
                            direction, tolerance, out Station station) && (station.P | endpoint.P) <= tolerance)
                    {
                        stations.Add(endpoint);
                        end = endpoint;
                        return true;
                    }
                }
            }
            Station next = null;
            bool advanced = false;
            // Predictor-corrector: step along direction in 3D and by the matching uv offsets, then
            // Solve in the plane through the predicted point. Each rejection halves the step, at
            // most 20 times and never below epsilon.
            for (int attempt = 0; attempt < 20 && minimum >= epsilon; attempt++, minimum *= 0.5)
            {
                a.DerivationAt(current.A, out _, out GeoVector au, out GeoVector av);
                b.DerivationAt(current.B, out _, out GeoVector bu, out GeoVector bv);
                var predictor = new Station(current.P + minimum * direction,
                    current.A + Geometry.Dir2D(au, av, minimum * direction),
                    current.B + Geometry.Dir2D(bu, bv, minimum * direction));
                if (!Solve(a, b, predictor, predictor.P, direction, tolerance, out next))
                    continue;
                GeoVector movement = next.P - current.P;
                // A corrected point must advance at least half a step along direction and move at
                // most two steps, and its own direction must stay within about 26 degrees (cosine
                // 0.9) of the current one.
                if (movement * direction < minimum * 0.5 || movement.Length > 2 * minimum)
                    continue;
                GeoVector nextCross = a.GetNormal(next.A) ^ b.GetNormal(next.B);
                if (nextCross.Length > 1e-12 && Math.Abs(nextCross.Normalized * direction) < 0.9)
                    continue;
                // Leaving either rectangle means the trace crossed the border. The crossing
                // becomes the end, reusing a boundary station within tolerance of it; a crossing
                // within 10 tolerances of start is ignored, so a trace cannot end where it began.
                if (!Inside(next.A, ba) || !Inside(next.B, bb))
                {
                    if (BoundaryStation(a, ba, b, bb, current, next, direction, tolerance, out Station hit)
                        && (hit.P | start.P) > 10 * tolerance)
                    {
                        end = boundary.FirstOrDefault(s => (s.P | hit.P) <= tolerance) ?? hit;
                        stations.Add(end);
                        return true;
                    }
                    continue;
                }
                advanced = true;
                break;
            }
            if (!advanced)
            {
                Log($"step failed current={current.P} next={next?.P} step={minimum:R}");
                return false;
            }
            GeoVector cross1 = a.GetNormal(current.A) ^ b.GetNormal(current.B);
            GeoVector cross2 = a.GetNormal(next.A) ^ b.GetNormal(next.B);
            // A sign change of the direction component between two stations means the intersection
            // direction passed through zero, where the surfaces touch. Bisection locates that
            // point, which is inserted as a station and reported as critical.
            if (cross1 * direction * (cross2 * direction) < 0)
            {
                Station lower = current, upper = next;
                double lowerValue = cross1 * direction;
                for (int i = 0; i < 50 && (lower.P | upper.P) > tolerance * 0.1; i++)
                {
                    var guess = new Station(new GeoPoint(lower.P, upper.P),
                        new GeoPoint2D(lower.A, upper.A), new GeoPoint2D(lower.B, upper.B));
                    if (!Solve(a, b, guess, guess.P, direction, tolerance, out Station root))
                        return false;
                    GeoVector cross = a.GetNormal(root.A) ^ b.GetNormal(root.B);
                    if (cross * direction * lowerValue > 0)
                        lower = root;
                    else
                        upper = root;
                }
                var singular = new Station(new GeoPoint(lower.P, upper.P),
                    new GeoPoint2D(lower.A, upper.A), new GeoPoint2D(lower.B, upper.B));
                stations.Add(singular);
                critical.Add(singular.P);
            }
            stations.Add(next);
            // The next direction follows the new tangent, flipped to keep heading forward; a turn
            // under about 8 degrees (cosine above 0.99) lets the step grow by 30%, up to maximum.
            GeoVector nextDirection = cross2;
            if (nextDirection.Length > 1e-12)
            {
                nextDirection = nextDirection.Normalized;
                if (nextDirection * direction < 0)
                    nextDirection = -nextDirection;
                if (nextDirection * direction > 0.99)
                    minimum = Math.Min(maximum, minimum * 1.3);
                direction = nextDirection;
            }
            current = next;
        }
        return false;
    }

    /// <summary>
    /// A point of the intersection with its uv on a (A) and on b (B); instances are compared by
    /// reference in HashSet, Contains and ==.
    /// </summary>
    private sealed class Station
    {
        internal GeoPoint P;
        internal GeoPoint2D A;
        internal GeoPoint2D B;

        internal Station(GeoPoint p, GeoPoint2D a, GeoPoint2D b)
        {
            P = p;
            A = a;
            B = b;
        }
    }
}
