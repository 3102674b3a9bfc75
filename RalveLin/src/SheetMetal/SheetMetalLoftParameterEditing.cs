/*
 * Converts between the flat geometry of a rolled part and an editable list of loft cuts. Area
 * turns a stored solid into the 2D region of its flat face in the roll's local XY frame. Capture
 * compares the uncut blank with the current flat to record holes and boundary notches. Apply clips
 * those cuts against the blank, rebuilds the outline and holes, and extrudes a new flat solid.
 * Both rely on Pieces to split curves at mutual crossings and on Loops to chain the kept pieces
 * into closed regions, and both end with an area balance check that throws the LoftEditCuts error
 * on mismatch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Shapes;

namespace RalveLin.SheetMetal
{
    internal static class SheetMetalLoftParameterEditing
    {
        /// <summary>
        /// Shared distance and size tolerance: points closer than this coincide, and pieces or
        /// loops not larger than this are dropped.
        /// </summary>
        private const double Epsilon = 1e-7;

        private static System.Exception Invalid()
        {
            return SheetMetalOperations.Error("LoftEditCuts");
        }

        /// <summary>
        /// Moves the solid into the roll's local frame with the inverse placement. It then maps the
        /// base face's parameter plane to local XY, so the returned region is in the same frame
        /// that cut contours are stored in.
        /// </summary>
        internal static SimpleShape Area(string geometry, SheetMetalRollData roll)
        {
            RalveLin.GeoObject.Solid p = SheetMetalBending.Read(geometry);
            p.Modify(roll.Placement.GetInverse());
            FlatSheetInfo flat = SheetMetalOperations.RecognizeFlat(p, null);
            RalveLin.GeoObject.ISurface s = flat.BaseFace.Surface;
            // The map is fitted through the parameter points (0,0), (1,0) and (0,1) and the x and
            // y of their surface images, dropping z; for a plane surface these three pairs fix the
            // map exactly.
            ModOp2D m = ModOp2D.Fit([
                GeoPoint2D.Origin,
                new GeoPoint2D(1, 0),
                new GeoPoint2D(0, 1)
            ], [.. new[]
            {
                s.PointAt(GeoPoint2D.Origin),
                s.PointAt(new GeoPoint2D(1, 0)),
                s.PointAt(new GeoPoint2D(0, 1))
            }.Select(v => new GeoPoint2D(v.x, v.y))], false);
            return flat.BaseFace.Area.GetModified(m);
        }

        /// <summary>
        /// Splits the curve where it crosses edges of the other border, with each
        /// crossing refined by a few Newton steps, and where endpoints of those edges
        /// lie on the curve. Returns the pieces between consecutive split parameters.
        /// </summary>
        private static IEnumerable<RalveLin.Curve2D.ICurve2D> Pieces(
            RalveLin.Curve2D.ICurve2D curve, Border other)
        {
            // The ends 0 and 1 are always present, so the pieces cover the whole curve.
            List<double> parameters = [0, 1];
            foreach (var edge in other.Segments)
            {
                foreach (var hit in curve.Intersect(edge))
                {
                    double t = hit.par1, u = hit.par2;
                    // Only crossings strictly inside the curve split it, and only if they lie on
                    // the edge, with 1e-8 slack on the edge parameter.
                    if (t <= 0 || t >= 1 || u < -1e-8 || u > 1 + 1e-8) continue;
                    // Newton steps solve curve(t) = edge(u). With tangents a and b, the equation
                    // a·dt − b·du = d is solved by 2D cross products: dt = (d×b)/det and du =
                    // (d×a)/det. A step that would leave either range stops the refinement and
                    // keeps the last values.
                    for (int i = 0; i < 20; i++)
                    {
                        GeoVector2D d = edge.PointAt(u) - curve.PointAt(t);
                        if (d.Length < 1e-11) break;
                        var a = curve.DirectionAt(t); var b = edge.DirectionAt(u);
                        double det = a.x * b.y - a.y * b.x;
                        if (Math.Abs(det) < 1e-18) break;
                        double dt = (d.x * b.y - d.y * b.x) / det;
                        double du = (d.x * a.y - d.y * a.x) / det;
                        if (t + dt < 0 || t + dt > 1 || u + du < -1e-8 || u + du > 1 + 1e-8) break;
                        t += dt; u += du;
                    }
                    // The hit counts only if the refined points agree within Epsilon.
                    if (Geometry.Dist(curve.PointAt(t), edge.PointAt(u)) < Epsilon)
                        parameters.Add(t);
                }
                // A vertex of the other border lying on the curve also splits it, even when the
                // two curves do not cross there.
                foreach (var point in new[] { edge.StartPoint, edge.EndPoint })
                {
                    double t = curve.PositionOf(point);
                    // Projection step: t moves by (point − curve(t))·d/|d|², stopping when the
                    // step is below 1e-14 or would leave [0,1].
                    for (int i = 0; i < 15 && t >= 0 && t <= 1; i++)
                    {
                        var d = curve.DirectionAt(t); double n2 = d * d;
                        if (n2 < 1e-20) break;
                        double dt = (point - curve.PointAt(t)) * d / n2;
                        if (Math.Abs(dt) < 1e-14 || t + dt < 0 || t + dt > 1) break;
                        t += dt;
                    }
                    if (t > 0 && t < 1 && Geometry.Dist(curve.PointAt(t), point) < Epsilon)
                        parameters.Add(t);
                }
            }
            // After sorting, gaps of at most 1e-10 count as duplicate splits. For example, splits
            // 0, 0.4, 0.4, 1 give two pieces.
            parameters.Sort();
            for (int i = 1; i < parameters.Count; i++)
                if (parameters[i] - parameters[i - 1] > 1e-10
                    && curve.Trim(parameters[i - 1], parameters[i]) is { } piece
                    && piece.Length > Epsilon)
                    yield return piece;
        }

        internal static void Capture(SheetMetalPart part)
        {
            // Capture runs only once: an existing cut list is kept and not recomputed from the
            // geometry.
            if (part.RollCuts != null) return;
            SimpleShape blank = Area(part.BaseGeometry, part.Roll);
            SimpleShape loaded = Area(part.RollFlatGeometry, part.Roll);
            var cuts = new List<SheetMetalLoftCut>();
            // Every hole of the current flat becomes an interior cut with Notch false.
            foreach (var hole in loaded.Holes)
                cuts.Add(new SheetMetalLoftCut { Contour = JsonSerialize.ToString(new SimpleShape(hole.Clone())) });
            var edges = new List<RalveLin.Curve2D.ICurve2D>();
            // Notches come from the boundary difference: blank outline pieces that are off and
            // outside the current flat, then current outline pieces that are off the blank
            // outline. Testing each piece at its midpoint works because Pieces has already split
            // it at every crossing.
            foreach (var edge in blank.Outline.Segments)
                foreach (var piece in Pieces(edge, loaded.Outline))
                    if (loaded.Outline.GetMinDistance(piece.PointAt(.5)) > Epsilon
                        && !loaded.Contains(piece.PointAt(.5), true))
                        edges.Add(piece);
            foreach (var edge in loaded.Outline.Segments)
                foreach (var piece in Pieces(edge, blank.Outline))
                    if (blank.Outline.GetMinDistance(piece.PointAt(.5)) > Epsilon)
                        edges.Add(piece);
            // Area balance: blank area minus current area must equal hole areas plus notch areas
            // within max(1e-6, blank area × 1e-9). For a blank of 5000 with a hole of 10 and a
            // corner notch of 25, the current area must be 4965.
            double delta = cuts.Sum(c => ((SimpleShape)JsonSerialize.FromString(c.Contour)).Area);
            foreach (var loop in Loops(edges))
                if (loop.Area > Epsilon)
                {
                    delta += loop.Area;
                    cuts.Add(new SheetMetalLoftCut { Contour = JsonSerialize.ToString(loop), Notch = true });
                }
            if (Math.Abs(blank.Area - loaded.Area - delta) > Math.Max(1e-6, blank.Area * 1e-9))
                throw Invalid();
            part.RollCuts = cuts;
        }

        /// <summary>
        /// Greedily chains curves whose ends meet within Epsilon into closed borders, reversing a
        /// curve in place when it touches by its end. It empties the list passed in, throws when a
        /// chain cannot be continued, and drops loops whose area is not above Epsilon.
        /// </summary>
        private static List<SimpleShape> Loops(List<RalveLin.Curve2D.ICurve2D> edges)
        {
            var result = new List<SimpleShape>();
            while (edges.Count > 0)
            {
                var chain = new List<RalveLin.Curve2D.ICurve2D> { edges[0] }; edges.RemoveAt(0);
                while (Geometry.Dist(chain[^1].EndPoint, chain[0].StartPoint) > Epsilon)
                {
                    int j = edges.FindIndex(c => Geometry.Dist(c.StartPoint, chain[^1].EndPoint) < Epsilon || Geometry.Dist(c.EndPoint, chain[^1].EndPoint) < Epsilon);
                    if (j < 0) throw Invalid();
                    var c = edges[j]; edges.RemoveAt(j);
                    if (Geometry.Dist(c.StartPoint, chain[^1].EndPoint) > Epsilon) c.Reverse();
                    chain.Add(c);
                }
                SimpleShape loop = new(new Border([.. chain]));
                if (loop.Area > Epsilon) result.Add(loop);
            }
            return result;
        }

        /// <summary>
        /// Returns the part of cut that lies in blank. It takes cut outline pieces inside or on the
        /// blank outline, plus blank outline pieces strictly inside the cut. A piece on both
        /// outlines is taken only from the cut, so a shared edge is not added twice.
        /// </summary>
        internal static List<SimpleShape> Clip(SimpleShape blank, SimpleShape cut)
        {
            var edges = new List<RalveLin.Curve2D.ICurve2D>();
            foreach (var edge in cut.Outline.Segments)
                foreach (var piece in Pieces(edge, blank.Outline))
                    if (blank.Contains(piece.PointAt(.5), true)
                    || blank.Outline.GetMinDistance(piece.PointAt(.5)) < Epsilon)
                        edges.Add(piece);
            foreach (var edge in blank.Outline.Segments)
                foreach (var piece in Pieces(edge, cut.Outline))
                    if (cut.Outline.GetMinDistance(piece.PointAt(.5)) > Epsilon
                        && cut.Contains(piece.PointAt(.5), true))
                        edges.Add(piece);
            return Loops(edges);
        }

        internal static void Apply(SheetMetalPart part)
        {
            SimpleShape blank = Area(part.BaseGeometry, part.Roll);
            double removed = 0;
            var cuts = new List<SimpleShape>();
            // Every cut must overlap the blank. A cut with Notch false must lie wholly inside it:
            // its clipped area must equal its own area within max(1e-6, area × 1e-8).
            foreach (var editedCut in part.RollCuts)
            {
                SimpleShape cut = JsonSerialize.FromString(editedCut.Contour) as SimpleShape
                    ?? throw Invalid();
                var parts = Clip(blank, cut);
                double clipped = parts.Sum(s => s.Area);
                if (clipped < Epsilon || (!editedCut.Notch
                    && Math.Abs(clipped - cut.Area) > Math.Max(1e-6, cut.Area * 1e-8)))
                    throw Invalid();
                // The clipped area of each cut is summed separately, so overlapping cuts count the
                // overlap twice and make the final balance check throw.
                removed += clipped;
                cuts.Add(cut);
            }
            var edges = new List<RalveLin.Curve2D.ICurve2D>();
            // Each blank edge is split by every cut outline in turn. Only pieces that are off
            // every cut outline and outside every cut survive.
            foreach (var edge in blank.Outline.Segments)
            {
                IEnumerable<RalveLin.Curve2D.ICurve2D> pieces = [edge.Clone()];
                foreach (var cut in cuts)
                    pieces = [.. pieces.SelectMany(p => Pieces(p, cut.Outline))];
                edges.AddRange(pieces.Where(p => cuts.All(c => c.Outline.GetMinDistance(p.PointAt(.5)) > Epsilon
                    && !c.Contains(p.PointAt(.5), true))));
            }
            // Cut outline pieces strictly inside the blank close the new boundary. Pieces on the
            // blank outline are dropped, as the matching blank pieces were.
            foreach (var cut in cuts)
                foreach (var edge in cut.Outline.Segments)
                    foreach (var piece in Pieces(edge, blank.Outline))
                        if (blank.Outline.GetMinDistance(piece.PointAt(.5)) > Epsilon
                            && blank.Contains(piece.PointAt(.5), true))
                            edges.Add(piece);
            var loops = Loops(edges).OrderByDescending(s => s.Area).ToArray();
            // The largest loop is the outer contour; every other loop must lie
            // inside it as a hole.
            if (loops.Length == 0
                || loops.Skip(1).Any(s => !loops[0].Contains(s.GetSomeInnerPoint(), false)))
                throw Invalid();
            // No hole may contain an inner point of another hole.
            for (int i = 1; i < loops.Length; i++)
                for (int j = i + 1; j < loops.Length; j++)
                    if (loops[i].Contains(loops[j].GetSomeInnerPoint(), true)
                        || loops[j].Contains(loops[i].GetSomeInnerPoint(), true)) throw Invalid();
            SimpleShape result = new(loops[0].Outline, [.. loops.Skip(1).Select(s => s.Outline)]);
            // Same balance as in Capture: blank area minus result area must equal the summed
            // clipped areas.
            if (Math.Abs(blank.Area - result.Area - removed)
                > Math.Max(1e-6, blank.Area * 1e-9)) throw Invalid();

            // The region is placed on a plane parallel to XY at the height of the base face's
            // origin point and extruded by the flat's extrusion vector. The solid is then
            // validated, moved back by the roll placement and stored as the new flat geometry.
            var core = SheetMetalBending.Read(part.BaseGeometry);
            core.Modify(part.Roll.Placement.GetInverse());
            var flat = SheetMetalOperations.RecognizeFlat(core, null);
            RalveLin.GeoObject.PlaneSurface sheetSurface = new(new Plane(new GeoPoint(0, 0,
                flat.BaseFace.Surface.PointAt(GeoPoint2D.Origin).z), GeoVector.XAxis, GeoVector.YAxis));
            RalveLin.GeoObject.Solid updated = (RalveLin.GeoObject.Solid)RalveLin.GeoObject.Make3D.MakePrism(
                RalveLin.GeoObject.Face.MakeFace(sheetSurface, result),
                flat.Extrusion, null, false);
            SheetMetalOperations.ValidateSolid(updated);
            updated.Modify(part.Roll.Placement);
            part.RollFlatGeometry = SheetMetalBending.Snapshot(updated);
        }
    }
}
