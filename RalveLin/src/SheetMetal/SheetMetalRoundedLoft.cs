/*
 * Splits a loft from a rounded rectangle at z = 0 to a circle or rounded rectangle at z = Height
 * into a chain of patches. Each corner arc becomes a cone-like patch and each straight side a flat
 * triangle or trapezoid. Patches opens the ring either at a gap centred on the +x, +y corner or,
 * for a radian seam, by splitting at a ray. FacetedLayout, FlatBoundary and Build each walk that
 * chain in order to produce, in turn, a triangulated development, the outline of the flat blank,
 * and a folded solid sewn from offset faces.
 */
using Surfaces = RalveLin.GeoObject.Surfaces;
using RalveLin.GeoObject;
using RalveLin.Curve2D;

namespace RalveLin.SheetMetal;

public static class SheetMetalRoundedLoft
{
    /// <summary>
    /// Rejects any kind other than the two rounded-rectangle kinds, and rejects non-finite or
    /// non-positive sizes, non-finite offsets, and a bottom corner radius that is not below half
    /// the shorter bottom side. A SeamGap that is not below the smaller corner radius is rejected
    /// too, and, between two rounded rectangles, so is a top corner radius that is not below half
    /// the shorter top side.
    /// </summary>
    internal static void Validate(SheetMetalRollData d)
    {
        double top = d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle ? d.TopCornerRadius : d.TopRadius;
        if ((d.LoftKind != SheetMetalLoftKind.RoundedRectangleToCircle &&
             d.LoftKind != SheetMetalLoftKind.RoundedRectangleToRoundedRectangle) ||
            new[] { d.BottomWidth, d.BottomDepth, d.CornerRadius, top, d.Height, d.SeamGap }.Any(v => !double.IsFinite(v) || v <= 1e-6) ||
            !double.IsFinite(d.OffsetX) || !double.IsFinite(d.OffsetY) || d.CornerRadius >= Math.Min(d.BottomWidth, d.BottomDepth) / 2 - 1e-6 ||
            d.SeamGap >= Math.Min(d.CornerRadius, top) ||
            (d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle &&
             (new[] { d.TopWidth, d.TopDepth }.Any(v => !double.IsFinite(v) || v <= 1e-6) || top >= Math.Min(d.TopWidth, d.TopDepth) / 2 - 1e-6)))
            throw SheetMetalOperations.Error("RoundedLoftGeometry");
    }

    /// <summary>
    /// One link of the chain. A curved patch carries arcs and Start/End angles. A flat patch
    /// carries a straight Lower edge, an Apex and, only between two rounded rectangles, a straight
    /// Upper edge; its Start/End stay zero.
    /// </summary>
    internal sealed class Patch
    {
        internal ICurve Lower, Upper;
        internal GeoPoint Apex;
        internal SheetMetalRollData Cone; // null: planar corner seam
        internal double Start, End;
        internal bool Planar => Cone == null;
    }

    /// <summary>
    /// After validation, a radian seam is handed to SpecifiedPatches. Otherwise the angle range is
    /// walked quadrant by quadrant, leaving a gap at the seam.
    /// </summary>
    internal static List<Patch> Patches(SheetMetalRollData d)
    {
        Validate(d);
        if (d.SeamMode == SheetMetalSeamMode.Radians) return SpecifiedPatches(d);
        double bottomCorner = d.CornerRadius;
        double topCorner = d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle
            ? d.TopCornerRadius
            : d.TopRadius;
        // This is half the angle whose chord on the smaller corner circle equals SeamGap, since a
        // chord is 2r sin(half angle); the gap spans pi/4 plus or minus centering. Example:
        // SeamGap 2 with radii 10 and 12 gives centering = asin(0.1), about 0.100, and the chain
        // runs from about 0.886 to 6.969 rad.
        double centering = Math.Asin(d.SeamGap / (2 * Math.Min(bottomCorner, topCorner)));
        double patchStart = Math.PI / 4 + centering;
        double patchEnd = patchStart + 2 * Math.PI - 2 * centering;
        var result = new List<Patch>();
        var markedOffset = new GeoPoint(d.OffsetX, d.OffsetY, d.Height);

        for (double start = patchStart; start < patchEnd - 1e-10; )
        {
            // Quadrant index of start. The 1e-10 nudge keeps a start that lies on a boundary such
            // as pi/2 in the quadrant that begins there. Angles past 2pi map back onto the first
            // corner, so the example above gives five curved patches.
            int localSegment = (int)Math.Floor((start + 1e-10) / (Math.PI / 2));
            double end = Math.Min(patchEnd, (localSegment + 1) * Math.PI / 2);
            double middle = (start + end) / 2;
            // The signs of cos and sin at the patch middle pick the corner centre; for example,
            // middle 3pi/4 gives (-, +).
            var cornerCenter = new GeoPoint(Math.Sign(Math.Cos(middle)) * (d.BottomWidth / 2 - bottomCorner), Math.Sign(Math.Sin(middle)) * (d.BottomDepth / 2 - bottomCorner), 0);
            var topCenter = markedOffset + (d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle
                ? new GeoVector(Math.Sign(Math.Cos(middle)) * (d.TopWidth / 2 - topCorner), Math.Sign(Math.Sin(middle)) * (d.TopDepth / 2 - topCorner), 0)
                : GeoVector.NullVector);
            var lower = Ellipse.Construct(); lower.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, cornerCenter, bottomCorner, start, end - start);
            var upper = Ellipse.Construct(); upper.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, topCenter, topCorner, start, end - start);
            // Before each curved patch after the first, a flat patch is added: its lower edge is
            // the straight side and its apex is the new upper start. With a circular top, Upper
            // stays null because consecutive upper arcs meet at the same angle, so the patch is a
            // triangle.
            if (result.Count > 0) result.Add(new Patch { Lower = Line.TwoPoints(result[^1].Lower.EndPoint, lower.StartPoint), Apex = upper.StartPoint, Upper = d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle ? Line.TwoPoints(result[^1].Upper.EndPoint, upper.StartPoint) : null });
            // Cone describes the corner as a circle-to-circle loft between the two arc centres;
            // SheetMetalSmoothLoft uses it for bounds and development.
            result.Add(new Patch { Lower = lower, Upper = upper, Start = start, End = end, Cone = new() {
                LoftKind = SheetMetalLoftKind.CircleToCircle, FormingMode = SheetMetalFormingMode.DevelopableCurvedLoft,
                BottomRadius = bottomCorner, TopRadius = topCorner, Height = d.Height,
                OffsetX = topCenter.x - cornerCenter.x, OffsetY = topCenter.y - cornerCenter.y
            } });
            start = end;
        }
        return result;
    }

    /// <summary>
    /// Builds a closed ring of four quarter corners, each followed by its flat side, then splits
    /// the ring where a ray from the origin at SeamRadians crosses the bottom outline.
    /// </summary>
    private static List<Patch> SpecifiedPatches(SheetMetalRollData d)
    {
        double bottomCorner = d.CornerRadius;
        double topCorner = d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle ? d.TopCornerRadius : d.TopRadius;
        var result = new List<Patch>();
        for (int i = 0; i < 4; i++)
        {
            double start = i * Math.PI / 2, end = start + Math.PI / 2, middle = (start + end) / 2;
            var cornerCenter = new GeoPoint(Math.Sign(Math.Cos(middle)) * (d.BottomWidth / 2 - bottomCorner), Math.Sign(Math.Sin(middle)) * (d.BottomDepth / 2 - bottomCorner), 0);
            var topCenter = new GeoPoint(d.OffsetX, d.OffsetY, d.Height) + (d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle ? new GeoVector(Math.Sign(Math.Cos(middle)) * (d.TopWidth / 2 - topCorner), Math.Sign(Math.Sin(middle)) * (d.TopDepth / 2 - topCorner), 0) : GeoVector.NullVector);
            var lower = Ellipse.Construct(); lower.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, cornerCenter, bottomCorner, start, end - start);
            var upper = Ellipse.Construct(); upper.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, topCenter, topCorner, start, end - start);
            result.Add(new Patch { Lower = lower, Upper = upper, Start = start, End = end, Cone = new() {
                LoftKind = SheetMetalLoftKind.CircleToCircle, FormingMode = SheetMetalFormingMode.DevelopableCurvedLoft,
                BottomRadius = bottomCorner, TopRadius = topCorner, Height = d.Height,
                OffsetX = topCenter.x - cornerCenter.x, OffsetY = topCenter.y - cornerCenter.y } });
        }
        var connected = new List<Patch>();
        for (int i = 0; i < 4; i++)
        {
            var curved = result[i];
            var follower = result[(i + 1) % 4];
            connected.Add(curved);
            connected.Add(new Patch { Lower = Line.TwoPoints(curved.Lower.EndPoint, follower.Lower.StartPoint), Apex = follower.Upper.StartPoint,
                Upper = d.LoftKind == SheetMetalLoftKind.RoundedRectangleToRoundedRectangle ? Line.TwoPoints(curved.Upper.EndPoint, follower.Upper.StartPoint) : null });
        }
        // A ray of length 2*max(BottomWidth, BottomDepth) reaches past every point of the bottom
        // outline around the origin.
        double extent = 2 * Math.Max(d.BottomWidth, d.BottomDepth);
        var seamRay = new Line2D(GeoPoint2D.Origin, new(extent * Math.Cos(d.SeamRadians), extent * Math.Sin(d.SeamRadians)));
        for (int patch = 0; patch < connected.Count; patch++)
            foreach (var hit in connected[patch].Lower.GetProjectedCurve(Plane.XYPlane).Intersect(seamRay))
            {
                // Keeps only hits inside the patch's lower edge (par1, with a small tolerance) and
                // on the ray segment (par2).
                if (hit.par1 < -1e-9 || hit.par1 > 1 + 1e-9 || hit.par2 < 0 || hit.par2 > 1) continue;
                int cutPatch = patch;
                double clipped = Math.Clamp(hit.par1, 0, 1);
                // A hit at the very end of a patch is treated as the start of the next patch,
                // which avoids a zero-length slice.
                if (clipped > 1 - 1e-9) { cutPatch = (cutPatch + 1) % connected.Count; clipped = 0; }
                // The new order starts with the cut patch's part after the ray, goes once round
                // the ring and ends with that patch's part before the ray. The first hit that
                // qualifies decides; if no patch meets the ray, Invalid is thrown.
                var splitOrder = new List<Patch> { Slice(connected[cutPatch], clipped, 1) };
                for (int n = 1; n < connected.Count; n++) splitOrder.Add(connected[(cutPatch + n) % connected.Count]);
                if (clipped > 1e-9) splitOrder.Add(Slice(connected[cutPatch], 0, clipped));
                return splitOrder;
            }
        throw SheetMetalLoft.Invalid();
    }

    /// <summary>
    /// Trims copies of the curves to the parameter range [a, b] and maps Start/End linearly. A
    /// triangle keeps its apex, while a trapezoid takes the trimmed upper end as its apex.
    /// </summary>
    private static Patch Slice(Patch p, double a, double b)
    {
        var upper = p.Upper?.Clone();
        upper?.Trim(a, b);
        var lower = p.Lower.Clone();
        lower.Trim(a, b);
        return new Patch { Lower = lower, Upper = upper, Apex = upper != null ? upper.EndPoint : p.Apex, Cone = p.Cone,
            Start = p.Start + a * (p.End - p.Start), End = p.Start + b * (p.End - p.Start) };
    }

    /// <summary>
    /// Smallest bound over the corner cones; flat patches add no bound.
    /// </summary>
    internal static double RadiusBound(SheetMetalRollData d) => Patches(d).Where(p => !p.Planar).Min(p => SheetMetalSmoothLoft.RadiusBound(p.Cone));

    /// <summary>
    /// Triangulates the chain as one strip. bl and tl hold the current lower and upper point
    /// indices, each step adds the next pair with triangles (bl, tr, tl) and (bl, br, tr), and
    /// SheetMetalLoft.Develop then flattens the mesh.
    /// </summary>
    internal static SheetMetalLoft.Mesh FacetedLayout(SheetMetalRollData d)
    {
        var points = new List<GeoPoint>();
        var triangles = new List<int[]>();
        var chain = Patches(d);
        int bl = Add(chain[0].Lower.StartPoint, points);
        int tl = Add(chain[0].Upper?.StartPoint ?? chain[0].Apex, points);
        foreach (var p in chain)
        {
            if (p.Planar)
            {
                // For a triangular flat patch the top collapses to one point, so tr reuses tl and
                // only (bl, br, tr) is added.
                int br = Add(p.Lower.EndPoint, points), tr = p.Upper != null ? Add(p.Upper.EndPoint, points) : tl;
                if (p.Upper != null) triangles.Add([bl, tr, tl]);
                triangles.Add([bl, br, tr]);
                bl = br;
                tl = tr;
                continue;
            }
            // The number of steps scales with the sweep: Segments 48 over a quarter corner (pi/2)
            // gives 12 steps, and there is at least one step even for a small slice.
            int n = Math.Max(1, (int)Math.Ceiling((p.End - p.Start) / (2 * Math.PI) * d.Segments));
            for (int s = 0; s < n; s++)
            {
                int br = Add(p.Lower.PointAt((s + 1.0) / n), points), tr = Add(p.Upper.PointAt((s + 1.0) / n), points);
                triangles.Add([bl, tr, tl]); triangles.Add([bl, br, tr]);
                bl = br;
                tl = tr;
            }
        }
        return SheetMetalLoft.Develop(points.ToArray(), triangles);
    }

    /// <summary>
    /// Lays the patches out in the XY plane one after another. start and startSlant hold the flat
    /// images of the current lower and upper points, that is, of the edge shared with the next
    /// patch. Lower and upper pieces are then joined into one closed loop.
    /// </summary>
    internal static ICurve[] FlatBoundary(SheetMetalRollData d)
    {
        var lower = new List<ICurve>();
        var upper = new List<ICurve>();
        var start = GeoPoint.Origin;
        var startSlant = GeoPoint.Origin;
        foreach (var p in Patches(d))
        {
            if (p.Planar)
            {
                var sourceUp = p.Lower.EndPoint - p.Lower.StartPoint;
                var apexUp = (p.Upper?.StartPoint ?? p.Apex) - p.Lower.StartPoint;
                // On the first patch, the shared edge starts at the origin and points along +Y
                // with its true length.
                if (lower.Count == 0) startSlant = new(0, apexUp.Length, 0);
                double dot = sourceUp * apexUp.Normalized;
                double lateral2 = sourceUp * sourceUp - dot * dot;
                if (lateral2 <= 1e-12) throw SheetMetalLoft.Invalid();
                var radial = (startSlant - start).Normalized;
                var lateral = radial ^ GeoVector.ZAxis;
                // Keeps the lower edge's length and its angle to the shared edge. dot is the part
                // along that edge and sqrt(lateral2) the part across it, laid off along radial x
                // Z. A lower edge parallel to the shared edge throws.
                var end = start + dot * radial + Math.Sqrt(lateral2) * lateral;
                if (p.Upper != null)
                {
                    // The upper edge is drawn parallel to the flat lower edge and scaled to its
                    // own 3D length.
                    var endSlant = startSlant + p.Upper.Length / p.Lower.Length * (end - start);
                    upper.Add(Line.TwoPoints(startSlant, endSlant));
                    startSlant = endSlant;
                }
                lower.Add(Line.TwoPoints(start, end));
                start = end;
                continue;
            }

            var sizes = SheetMetalSmoothLoft.ArcBoundary(p.Cone, p.Start, p.End, false);
            var innerArc = sizes[0];
            var outerArc = sizes[2];
            outerArc.Reverse();
            if (lower.Count == 0) { start = innerArc.StartPoint; startSlant = outerArc.StartPoint; }
            var direction = (startSlant - start).Normalized;
            var normal = direction ^ GeoVector.ZAxis;
            // Fit maps the origin and the X and Y axes onto start, normal and direction, with Y
            // along the current shared edge. Both arcs are moved by this map, and then start and
            // startSlant advance to the arc ends.
            var move = ModOp.Fit(GeoPoint.Origin, [GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis],
                start, [normal, direction, GeoVector.ZAxis]);
            ((IGeoObject)innerArc).Modify(move);
            ((IGeoObject)outerArc).Modify(move);
            lower.Add(innerArc);
            upper.Add(outerArc);
            start = innerArc.EndPoint;
            startSlant = outerArc.EndPoint;
        }
        // Loop order: lower pieces forwards, a closing edge at the far end, upper pieces reversed
        // and in reverse order, then a line back to the first lower point.
        var loop = new List<ICurve>(lower) { Line.TwoPoints(start, startSlant) };
        for (int i = upper.Count - 1; i >= 0; i--) { upper[i].Reverse(); loop.Add(upper[i]); }
        loop.Add(Line.TwoPoints(upper[0].EndPoint, lower[0].StartPoint));
        return loop.ToArray();
    }

    /// <summary>
    /// Builds a face on the plane through the first three points, bounded by straight edges in
    /// order and closed back to the first point.
    /// </summary>
    private static Face Polygon(params GeoPoint[] points) =>
        Face.MakeFace(new PlaneSurface(new Plane(points[0], points[1], points[2])), Enumerable.Range(0, points.Length).Select(i => (ICurve)Line.TwoPoints(points[i], points[(i + 1) % points.Length])).ToArray());

    internal static Solid Build(SheetMetalPart part, bool flat)
    {
        var d = part.Roll;
        d.Validate();
        double thickness = part.Rules.Thickness, k = part.Rules.KFactor;
        // The inward offset k*thickness must stay below the smallest corner-cone bound, with a
        // 1e-6 margin.
        if (k * thickness >= RadiusBound(d) - 1e-6) throw SheetMetalOperations.Error("RoundedLoftGeometry");
        Solid result;
        if (flat)
        {
            var prism = Path.Construct();
            prism.Set(FlatBoundary(d));
            result = (Solid)Make3D.MakePrism(prism, -thickness * GeoVector.ZAxis);
        }
        else
        {
            var chain = Patches(d);
            var faces = new List<Face>();
            var domain = new BoundingRect(0, 0, 1, 1);
            OffsetSurface outer0 = null;
            GeoVector n0 = GeoVector.NullVector;
            for (int i = 0; i < chain.Count; i++)
            {
                var p = chain[i];
                if (p.Planar)
                {
                    var p0 = p.Lower.StartPoint; var p1 = p.Lower.EndPoint; var apex = p.Apex;
                    // Every patch is offset to both sides of its source surface, by -k*thickness
                    // and by (1-k)*thickness, so the given geometry is the neutral layer. The sign
                    // of n depends on the edge direction; the shell's orientation is settled after
                    // sewing.
                    var n = ((p1 - p0) ^ (apex - p0)).Normalized;
                    var inner0 = p0 - k * thickness * n; var inner1 = p1 - k * thickness * n; var innerApex = apex - k * thickness * n;
                    var outer0b = p0 + (1 - k) * thickness * n; var outer1 = p1 + (1 - k) * thickness * n; var outerApex = apex + (1 - k) * thickness * n;
                    if (p.Upper == null) { faces.Add(Polygon(inner0, inner1, innerApex)); faces.Add(Polygon(outer0b, outer1, outerApex)); }
                    else
                    {
                        // In a trapezoid, Apex is the upper end and Upper.StartPoint the upper
                        // start, so each quad runs round all four corners and an extra face closes
                        // the top edge.
                        var topIn = p.Upper.StartPoint - k * thickness * n; var topOut = p.Upper.StartPoint + (1 - k) * thickness * n;
                        faces.Add(Polygon(inner0, inner1, innerApex, topIn));
                        faces.Add(Polygon(outer0b, outer1, outerApex, topOut));
                        faces.Add(Polygon(innerApex, outerApex, topOut, topIn));
                    }
                    faces.Add(Polygon(inner0, outer0b, outer1, inner1));
                    // Only the first and last patches get end caps, which close the ring at the
                    // seam; neighbouring patches share their side edges.
                    if (i == 0) faces.Add(p.Upper == null ? Polygon(inner0, innerApex, outerApex, outer0b) : Polygon(inner0, p.Upper.StartPoint - k * thickness * n, p.Upper.StartPoint + (1 - k) * thickness * n, outer0b));
                    if (i == chain.Count - 1) faces.Add(Polygon(inner1, innerApex, outerApex, outer1));
                    continue;
                }
                var ruled = new RuledSurface(p.Lower, p.Upper);
                var inner = new OffsetSurface(ruled.Clone(), -k * thickness, domain);
                var outer = new OffsetSurface(ruled.Clone(), (1 - k) * thickness, domain);
                // The first corner's outer offset and its ruled normal at the centre are kept for
                // the orientation check after sewing.
                if (outer0 == null) { outer0 = outer; n0 = ruled.GetNormal(new(.5, .5)); }
                faces.Add(Face.MakeFace(inner, domain)); faces.Add(Face.MakeFace(outer, domain));
                // The faces at v = 0 (bottom) and v = 1 (top) join the inner and outer offsets
                // along the arc edges.
                foreach (double v in new[] { 0.0, 1.0 }) faces.Add(Face.MakeFace(new RuledSurface(inner.FixedV(v, 0, 1), outer.FixedV(v, 0, 1)), domain));
                if (i == 0 || i == chain.Count - 1) { double u = i == 0 ? 0 : 1; faces.Add(Polygon(inner.PointAt(new(u, 0)), inner.PointAt(new(u, 1)), outer.PointAt(new(u, 1)), outer.PointAt(new(u, 0)))); }
            }
            var shells = Make3D.SewFaces(faces.ToArray(), 1e-6, true);
            // Sewing must produce exactly one shell with no open edges.
            if (shells == null || shells.Length != 1 || shells[0].OpenEdges.Length > 0) throw SheetMetalLoft.Invalid();
            shells[0].AssertOutwardOrientation();
            // Surface normals identify the "outer" side per patch independent of chain traversal direction.
            var ruledOuter = shells[0].Faces.Select(f => f.Surface).OfType<OffsetSurface>()
                .First(s => s.SameGeometry(domain, outer0, domain, 1e-7, out _));
            // Reverses the whole shell if the sewn copy of the first corner's outer offset faces
            // against that corner's ruled normal.
            if (ruledOuter.GetNormal(new(.5, .5)) * n0 < 0) shells[0].ReverseOrientation();
            result = Solid.Construct();
            result.SetShell(shells[0]);
        }
        SheetMetalOperations.ValidateSolid(result);
        result.Modify(d.Placement);
        return result;
    }

    /// <summary>
    /// Appends the point and returns its index; the strip code shares vertices by reusing these
    /// indices.
    /// </summary>
    private static int Add(GeoPoint p, List<GeoPoint> points)
    {
        points.Add(p);
        return points.Count - 1;
    }
}
