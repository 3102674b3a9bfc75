/*
 * Checks a sheet-metal part against two manufacturing rules: a minimum bend or form radius, and a
 * minimum clearance from each hole to the outline and to the bend zones. Radius checks use the
 * part's stored data. Clearance checks unfold the part if needed, read the flat base face into a
 * plane with unit axes, and measure hole borders with a distance test that subdivides curves.
 */
namespace RalveLin.SheetMetal;

using System.Linq;
using GeoObject;
using Curve2D;
using Shapes;
using System.Collections.Generic;

public static class SheetMetalManufacturing
{
    /// <summary>
    /// Pushes every pair of segments, then pops pairs and drops any whose bounding boxes are
    /// already at least limit apart. A line paired with a line, circle or ellipse is measured
    /// exactly with MinDistance. Other pairs are sampled at parameters 0, 0.5 and 1 on each curve
    /// (nine point pairs), and if none is close, the curve with the larger extent is halved and
    /// both halves are pushed again.
    /// </summary>
    private static bool TooClose(Border first, Border second, double limit)
    {
        Stack<(ICurve2D, ICurve2D)> stack = new();
        foreach (var a in first.GetClonedSegments()) foreach (var b in second.GetClonedSegments()) stack.Push((a, b));
        int visited = 0;
        while (stack.Count > 0)
        {
            var (a, b) = stack.Pop();
            var ea = a.GetExtent(); var eb = b.GetExtent();
            double dx = System.Math.Max(0, System.Math.Max(ea.Left - eb.Right, eb.Left - ea.Right));
            double dy = System.Math.Max(0, System.Math.Max(ea.Bottom - eb.Top, eb.Bottom - ea.Top));
            // Exclude candidates which cannot become close.
            if (System.Math.Sqrt(dx * dx + dy * dy) + 1e-7 >= limit) continue;
            if ((a is Line2D && (b is Line2D || b is Ellipse2D || b is Circle2D)) || (b is Line2D && (a is Ellipse2D || a is Circle2D)))
            { if (a.MinDistance(b) + 1e-7 < limit) return true; continue; }
            double[] sa = { 0, .5, 1 }; double[] sb = { 0, .5, 1 };
            foreach (double ta in sa) foreach (double tb in sb)
                if (Geometry.Dist(a.PointAt(ta), b.PointAt(tb)) + 1e-7 < limit) return true;
            // Counts only pairs that reach sampling. Past 100000 it throws, so a stack that keeps
            // growing cannot run forever.
            if (++visited > 100000) throw SheetMetalOperations.Error("ManufacturingDistance");
            if (System.Math.Max(ea.Width, ea.Height) >= System.Math.Max(eb.Width, eb.Height))
            { stack.Push((a.Trim(0, .5), b)); stack.Push((a.Trim(.5, 1), b)); }
            else
            { stack.Push((a, b.Trim(0, .5))); stack.Push((a, b.Trim(.5, 1))); }
        }
        return false;
    }
    public static void Check(Solid source, double minimumRadius, double holeClearance)
    {
        // Both values must be finite and nonnegative. Zero turns the matching check off.
        if (new[] { minimumRadius, holeClearance }.Any(v => !double.IsFinite(v) || v < 0))
            throw SheetMetalOperations.Error("InvalidRules");
        SheetMetalPart part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
        if (minimumRadius > 0)
        {
            // Loft rolls with forming mode 0 have no single radius to compare, so the radius check
            // is refused.
            if (part.Roll?.LoftKind > 0 && part.Roll.FormingMode == 0) throw SheetMetalOperations.Error("LoftRadiusCheck");
            // A rounded-forming roll is limited by its radius bound minus K × thickness. Other
            // rolls are limited by the smaller of the bottom and top radii. Suppressed forms are
            // skipped, and a tolerance of 1e-7 allows an exact match.
            if (part.Bends.Any(b => b.Radius + 1e-7 < minimumRadius) || part.Forms.Where(f=>!f.Suppressed).Any(f => f.RootRadius + 1e-7 < minimumRadius) || (part.Roll != null && (part.Roll.FormingMode==1?SheetMetalSmoothLoft.RadiusBound(part.Roll)-part.Rules.KFactor*part.Rules.Thickness:System.Math.Min(part.Roll.BottomRadius, part.Roll.TopRadius)) + 1e-7 < minimumRadius)) throw SheetMetalOperations.Error("ManufacturingRadius");
        }
        if (holeClearance <= 0) return;
        // Unfolds only folded or partial parts that have bends, forms or a roll. Any other part is
        // checked on a copy, as is.
        Solid flat = part.State is "Folded" or "Partial" && (part.Bends.Count> 0 || part.Forms.Count > 0|| part.Roll != null) ? SheetMetalBending.Unfold(source) : (Solid)source.Clone();
        part = SheetMetalPart.Prepared(flat);
        FlatSheetInfo info = SheetMetalOperations.RecognizeFlat(flat);
        Face face = info.BaseFace; PlaneSurface original = (PlaneSurface)face.Surface;
        GeoVector x = original.DirectionX.Normalized;
        // Unit X and Y axes make distances in the 2D domain equal to model lengths, so they can be
        // compared directly with holeClearance.
        PlaneSurface normalized = new(new Plane(original.Location, x, original.Normal.Normalized ^ x));
        original.SameGeometry(face.Domain, normalized, face.Domain, 1e-7, out ModOp2D op);
        var shape = face.Area.GetModified(op);
        foreach (var hole in shape.Holes)
        {
            if (TooClose(shape.Outline, hole, holeClearance)) throw SheetMetalOperations.Error("ManufacturingClearance");
            // The index i is the bend's position in Bends, and it is matched against
            // SuppressedBends.
            foreach (var b in part.Bends.Where((b,i) => !part.SuppressedBends.Contains(i)))
            {
                var axis0 = normalized.PositionOf(b.Origin); var axis1 = normalized.PositionOf(b.Origin + b.Axis);
                // delta is the bend-allowance width across the bend, measured along U, so
                // axis0–axis1–+delta marks the bend zone in flat coordinates.
                var delta = normalized.PositionOf(b.Origin + b.Allowance * b.U) - axis0;
                CompoundShape bend = new(new SimpleShape(Border.MakePolygon([axis0, axis1, axis1 + delta, axis0 + delta])));
                CompoundShape holeShape = new(new SimpleShape(hole.Clone()));
                // A hole is rejected if it overlaps the bend zone by more than 1e-8 in area, or if
                // it lies within the clearance of either boundary line of the zone.
                if (CompoundShape.Intersection(bend, holeShape, 1e-7).Area > 1e-8 || TooClose(hole, new Border(new Line2D(axis0, axis1)), holeClearance) || TooClose(hole, new Border(new Line2D(axis0 + delta, axis1 + delta)), holeClearance)) throw SheetMetalOperations.Error("ManufacturingClearance");
            }
        }
    }

}
