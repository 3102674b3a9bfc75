/*
 * Checks and stores the flat pattern of a rolled or lofted sheet-metal part, and builds the formed
 * solid from that pattern. AcceptFlat takes an edited flat solid, checks that it only removes
 * material from the flat base face recorded in the part's base geometry, and stores it in
 * RollFlatGeometry. Patches splits the roll description into patches. Each patch has a 2D domain
 * in flat coordinates and inner and outer 3D surfaces. Build reads RollFlatGeometry, cuts the flat
 * outline into per-patch regions and maps their borders onto each patch's surfaces. It then adds
 * side faces along the sheet edge, sews the faces into one shell, fixes its orientation and
 * applies the roll placement.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.SheetMetal;

internal static class SheetMetalLoftMachining
{
    /// <summary>
    /// Epsilon is the general geometric tolerance; CurveError is the stricter limit a mapped 2D
    /// curve may deviate from the exact mapping in Map.
    /// </summary>
    const double Epsilon = 1e-7, CurveError = 2e-8;

    /// <summary>
    /// Throws "FlatCutsOnly" unless source has a planar face matching the stored base face, the
    /// same extrusion vector, and an outline that lies inside the stored, hole-free outline. On
    /// success it stores a snapshot of source and clears RollCuts.
    /// </summary>
    internal static void AcceptFlat(Solid source, SheetMetalPart part)
    {
        FlatSheetInfo before = SheetMetalOperations.RecognizeFlat(SheetMetalBending.Read(part.BaseGeometry), null);
        Face baseFace = source.Shells[0].Faces.FirstOrDefault(f => f.Surface is PlaneSurface && f.Surface.SameGeometry(f.Domain, before.BaseFace.Surface, before.BaseFace.Domain, Epsilon, out _)) ?? throw SheetMetalOperations.Error("FlatCutsOnly");
        FlatSheetInfo after = SheetMetalOperations.RecognizeFlat(source, baseFace);
        // A change of thickness or extrusion direction shows up as a different extrusion vector
        // and is rejected.
        if ((after.Extrusion - before.Extrusion).Length > Epsilon) throw SheetMetalOperations.Error("FlatCutsOnly");
        PlaneSurface reference = (PlaneSurface)before.BaseFace.Surface;
        GeoVector u = reference.DirectionX.Normalized;
        // Both faces are compared in one shared parameter frame built from the reference plane: a
        // unit X axis and a Y axis of normal cross X.
        PlaneSurface canonical = new PlaneSurface(new Plane(reference.Location, u, reference.Normal.Normalized ^ u));

        after.BaseFace.Surface.SameGeometry(after.BaseFace.Domain, canonical, before.BaseFace.Domain, Epsilon, out ModOp2D afterToCanonical);
        before.BaseFace.Surface.SameGeometry(before.BaseFace.Domain, canonical, before.BaseFace.Domain, Epsilon, out ModOp2D beforeToCanonical);
        SimpleShape afterShape = after.BaseFace.Area.GetModified(afterToCanonical), beforeShape = before.BaseFace.Area.GetModified(beforeToCanonical);
        // A larger area means material was added somewhere. Holes in the stored face are rejected,
        // so containment is only tested against a plain outline.
        if (afterShape.Area > beforeShape.Area + Epsilon || beforeShape.Holes.Length != 0) throw SheetMetalOperations.Error("FlatCutsOnly");
        foreach (ICurve2D candidate in afterShape.Outline.Segments)
        {
            List<double> breaks = [0, 1];
            // Each new outline segment is split at its crossings with the old outline (par2 taken
            // with a 1E-8 margin), so that every piece lies wholly inside or wholly outside the
            // old shape.
            foreach (ICurve2D reference2 in beforeShape.Outline.Segments) breaks.AddRange(candidate.Intersect(reference2).Where(p => p.par1 > 0 && p.par1 < 1 && p.par2 >= -1E-8 && p.par2 <= 1 + 1E-8).Select(p => p.par1));
            breaks.Sort();
            // Each piece is tested at its 1/4, 1/2 and 3/4 points. On a segment with no crossings
            // that means parameters 0.25, 0.5 and 0.75.
            for (int i = 1; i < breaks.Count; i++) for (int sample = 1; sample < 4; sample++)
            {
                GeoPoint2D p = candidate.PointAt(breaks[i - 1] + (breaks[i] - breaks[i - 1]) * sample / 4);
                // A point on the old outline is accepted through the distance test, so edges
                // shared with the original do not count as added material.
                if (!beforeShape.Contains(p, true) && beforeShape.Outline.GetMinDistance(p) > Epsilon) throw SheetMetalOperations.Error("FlatCutsOnly");
            }
        }
        part.RollFlatGeometry = SheetMetalBending.Snapshot(source);
        part.RollCuts = null;
    }

    /// <summary>
    /// Closed loop lo, lo end to hi end, hi reversed, hi start to lo start, so a ruled strip
    /// between two curves gets a counter-running boundary.
    /// </summary>
    private static ICurve[] Rectangle(ICurve lo, ICurve hi)
    {
        ICurve b = hi.Clone(); b.Reverse();
        return [lo.Clone(), Line.TwoPoints(lo.EndPoint, hi.EndPoint), b, Line.TwoPoints(hi.StartPoint, lo.StartPoint)];
    }
    /// <summary>
    /// Drops the Z coordinate by projecting onto the XY plane; flat curves are expected to lie in
    /// that plane.
    /// </summary>
    private static SimpleShape Shape(IEnumerable<ICurve> curves) => new(new Border([.. curves.Select(c => c.GetProjectedCurve(Plane.XYPlane))]));
    /// <summary>
    /// The ruled surface spans the neutral layer. The inner and outer faces are offset by -k·t and
    /// (1-k)·t, so their spacing is always t. Developed spans the same strip in the flat pattern
    /// and links flat points to (u,v).
    /// </summary>
    private static Patch Curved(ICurve lo, ICurve hi, ICurve flatLo, ICurve flatHi, double thickness, double k)
    {
        RuledSurface s = new(lo, hi); BoundingRect b = new(0, 0, 1, 1);
        return new Patch { Domain = Shape(Rectangle(flatLo, flatHi)), Developed = new RuledSurface(flatLo, flatHi), Inner = new OffsetSurface(s.Clone(), -k * thickness, b), Outer = new OffsetSurface(s.Clone(), (1 - k) * thickness, b) };
    }
    /// <summary>
    /// flat, inner and outer hold the same corners in the same order, either three or four of them.
    /// </summary>
    private static Patch Planar(GeoPoint[] flat, GeoPoint[] inner, GeoPoint[] outer)
    {
        ISurface Surface(GeoPoint[] points)
        {
            GeoVector ex = flat[1] - flat[0], ey = flat[2] - flat[0], dx = points[1] - points[0], dy = points[2] - points[0];
            // Solves for ux and uy so that the flat edges ex and ey map to the 3D edges dx and dy.
            // Example: flat (0,0),(2,0),(0,1) with 3D edges dx=(0,2,0) and dy=(0,0,1) gives
            // ux=(0,1,0) and uy=(0,0,1).
            double det = ex.x * ey.y - ex.y * ey.x; GeoVector ux = (ey.y * dx - ex.y * dy) / det, uy = (ex.x * dy - ey.x * dx) / det;
            // The origin is shifted so that the flat point (x,y) of corner 0 lands on points[0].
            // The plane's parameters are therefore flat XY coordinates, which lets Patch.Map pass
            // planar curves through unchanged. A fourth corner is not used to set up the plane.
            return new PlaneSurface(points[0] - flat[0].x * ux - flat[0].y * uy, ux, uy);
        }
        return new Patch { Domain = new SimpleShape(Border.MakePolygon([.. flat.Select(p => new GeoPoint2D(p.x, p.y))])), Inner = Surface(inner), Outer = Surface(outer) };
    }

    /// <summary>
    /// Three layouts are handled: Roll forming of a non-truncated loft as a mesh of planar facets;
    /// rounded-polygon lofts as alternating planar and ruled patches; and smooth or truncated lofts
    /// as a single ruled patch between two arcs.
    /// </summary>
    internal static List<Patch> Patches(SheetMetalPart part)
    {
        SheetMetalRollData roll = part.Roll; double t = part.Rules.Thickness, k = part.Rules.KFactor;
        List<Patch> result = [];
        if (roll.FormingMode == SheetMetalFormingMode.Roll && roll.LoftKind != SheetMetalLoftKind.Truncated)
        {
            SheetMetalLoft.Mesh mesh = SheetMetalLoft.Layout(roll);
            GeoPoint[] inside = SheetMetalLoft.Offset(mesh, mesh.Points, -k * t), outside = SheetMetalLoft.Offset(mesh, mesh.Points, (1 - k) * t);
            foreach (int[] face in mesh.Faces) result.Add(Planar([.. face.Select(i => mesh.Flat[i])], [.. face.Select(i => inside[i])], [.. face.Select(i => outside[i])]));
        }
        else if (roll.LoftKind >= SheetMetalLoftKind.RoundedPolygon)
        {
            List<SheetMetalRoundedLoft.Patch> rounded = SheetMetalRoundedLoft.Patches(roll);
            ICurve[] flat = SheetMetalRoundedLoft.FlatBoundary(roll);
            // Flat boundary order: the lower edges of all patches, one connecting curve, the upper
            // edges, then one closing curve. The upper edges are reversed in both order and
            // direction so they run the same way as the lower edges. shared is the current start
            // point on that upper chain.
            int count = rounded.Count; ICurve[] upper = [.. flat.Skip(count + 1).Take(flat.Length - count - 2).Reverse().Select(c => { ICurve r = c.Clone(); r.Reverse(); return r; })]; int next = 0; GeoPoint shared = upper[0].StartPoint;
            for (int i = 0; i < count; i++)
            {
                SheetMetalRoundedLoft.Patch p = rounded[i]; ICurve f0 = flat[i];
                if (p.Planar)
                {
                    // A planar patch without an upper edge is a triangle whose flat third corner
                    // is the current upper point. With an upper edge it is a quad, and the chain
                    // advances by one curve.
                    List<GeoPoint> points = [p.Lower.StartPoint, p.Lower.EndPoint, p.Apex], flat2 = [f0.StartPoint, f0.EndPoint, p.Upper is null ? shared : upper[next].EndPoint];
                    if (p.Upper is not null) { points.Add(p.Upper.StartPoint); flat2.Add(shared); shared = upper[next++].EndPoint; }
                    // The normal comes from the first three 3D corners; all corners are offset
                    // along it by the same -k·t and (1-k)·t as the ruled patches.
                    GeoVector normal = ((points[1] - points[0]) ^ (points[2] - points[0])).Normalized;
                    result.Add(Planar([.. flat2], points.Select(q => q - k * t * normal).ToArray(), points.Select(q => q + (1 - k) * t * normal).ToArray()));
                }
                else { ICurve f1 = upper[next++]; result.Add(Curved(p.Lower, p.Upper!, f0, f1, t, k)); shared = f1.EndPoint; }
            }
        }
        else
        {
            double bottomRadius = roll.BottomRadius, topRadius = roll.TopRadius, height = roll.Height, offsetX = roll.OffsetX, offsetY = roll.OffsetY, planeShift = 0;
            // For a closed truncated seam the arc is centred on the seam. Half of the missing (360
            // - Angle) degrees, converted to radians, is added to SeamRadians. Example: Angle 300
            // gives an added π/6.
            double startAngle = roll.LoftKind == SheetMetalLoftKind.Truncated
                ? roll.SeamMode == SheetMetalSeamMode.Closed ? roll.SeamRadians + ((360 - roll.Angle) * Math.PI / 360) : 0 : SheetMetalSmoothLoft.Start(roll);
            double endAngle = roll.LoftKind == SheetMetalLoftKind.Truncated ? startAngle + roll.Angle * Math.PI / 180 : SheetMetalSmoothLoft.End(roll); ICurve[] flat;
            if (roll.LoftKind == SheetMetalLoftKind.Truncated)
            {
                double vertical = topRadius - bottomRadius, developed = Math.Sqrt(vertical * vertical + height * height);
                // Both rims are moved by k·t along the cone's slant normal, which has radial part
                // height/developed and axial part -vertical/developed. Example: equal radii 10,
                // height 50, k 0.5, t 2 gives radii 11 and planeShift 0.
                bottomRadius += k * t * height / developed; topRadius += k * t * height / developed; planeShift = -k * t * vertical / developed; offsetX = offsetY = 0;
                SheetMetalRollData arc = new() { BottomRadius = bottomRadius, TopRadius = topRadius, Height = height };
                flat = SheetMetalSmoothLoft.ArcBoundary(arc, startAngle, endAngle, true);
            }
            else flat = SheetMetalSmoothLoft.FlatBoundary(roll);
            ICurve flat0 = flat[0].Clone(), flat1 = flat[2].Clone(); flat1.Reverse();
            // With a centred, widening loft the two flat edges are swapped so that flat0 pairs
            // with the lower arc.
            if (Math.Abs(offsetX) + Math.Abs(offsetY) < 1E-12 && topRadius > bottomRadius + 1E-12) (flat0, flat1) = (flat1, flat0);
            Ellipse lower = Ellipse.Construct(); lower.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(0, 0, planeShift), bottomRadius, startAngle, endAngle - startAngle);
            Ellipse upper = Ellipse.Construct(); upper.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(offsetX, offsetY, planeShift + height), topRadius, startAngle, endAngle - startAngle);
            result.Add(Curved(lower, upper, flat0, flat1, t, k));
        }
        return result;
    }

    /// <summary>
    /// Planar patches carry no Developed surface, and their 2D coordinates are already the surface
    /// parameters.
    /// </summary>
    internal sealed class Patch
    {
        internal SimpleShape Domain = null!;
        internal ISurface Inner = null!, Outer = null!;
        internal RuledSurface? Developed;
        internal bool Planar => Developed is null;

        /// <summary>
        /// Finds (u,v) on Developed whose point equals (p.x, p.y, 0). It samples 65 rulings, clamps
        /// the projection onto each one to [0,1], and takes the nearest as a start. Up to 25
        /// clamped Newton steps on the XY Jacobian follow. If the residual is still above Epsilon
        /// it throws "LoftCutMapping" with diagnostic data.
        /// </summary>
        internal GeoPoint2D Inverse(GeoPoint2D p)
        {
            if (Planar) return p;
            GeoPoint sample = new(p.x, p.y, 0); GeoPoint2D best = GeoPoint2D.Origin; double bestDistance = double.MaxValue;
            for (int i = 0; i <= 64; i++)
            {
                double u = i / 64.0; GeoPoint origin = Developed!.PointAt(new(u, 0)); GeoVector direction = Developed.PointAt(new(u, 1)) - origin;
                double t = Math.Max(0, Math.Min(1, ((sample - origin) * direction) / (direction * direction))); double distance = (origin + t * direction).Distance(sample);
                if (distance < bestDistance) { bestDistance = distance; best = new(u, t); }
            }
            for (int iteration = 0; iteration < 25; iteration++)
            {
                Developed!.DerivationAt(best, out GeoPoint current, out GeoVector du, out GeoVector dv);
                GeoVector delta = sample - current; if (delta.Length < 1E-10) return best;
                double determinant = du.x * dv.y - du.y * dv.x; if (Math.Abs(determinant) < 1E-14) break;
                best.x += (delta.x * dv.y - delta.y * dv.x) / determinant; best.y += (du.x * delta.y - du.y * delta.x) / determinant;
                best.x = Math.Max(0, Math.Min(1, best.x)); best.y = Math.Max(0, Math.Min(1, best.y));
            }
            if (Developed!.PointAt(best).Distance(sample) > Epsilon)
            {
                InvalidOperationException error = SheetMetalOperations.Error("LoftCutMapping");
                error.Data["Inverse"] = $"target={sample} uv={best} error={Developed.PointAt(best).Distance(sample):R}";
                throw error;
            }
            return best;
        }
        /// <summary>
        /// Maps a flat-plane vector to a parameter-space vector by inverting the XY part of
        /// Developed's Jacobian at uv.
        /// </summary>
        internal GeoVector2D Direction(GeoPoint2D uv, GeoVector2D v)
        {
            Developed!.DerivationAt(uv, out _, out GeoVector du, out GeoVector dv); double determinant = du.x * dv.y - du.y * dv.x;
            return new((v.x * dv.y - v.y * dv.x) / determinant, (du.x * v.y - du.y * v.x) / determinant);
        }
        /// <summary>
        /// Returns the curve expressed in (u,v). If the chord between the inverted endpoints
        /// reproduces the curve within CurveError at 15 interior samples, that straight line is
        /// used. Otherwise the result is a piecewise cubic B-spline.
        /// </summary>
        internal ICurve2D Map(ICurve2D curve)
        {
            if (Planar) return curve.Clone();
            GeoPoint2D start = Inverse(curve.StartPoint), end = Inverse(curve.EndPoint); Line2D chord = new(start, end);
            bool straight = true;
            for (int i = 1; i < 16 && straight; i++) straight = Developed!.PointAt(chord.PointAt(i / 16.0)).Distance(new GeoPoint(curve.PointAt(i / 16.0), 0)) < CurveError;
            if (straight) return chord;
            List<double> knots = [0]; List<GeoPoint2D> poles = [start];
            Subdivide(0, 1, start, end, 0);
            // End knots have multiplicity 4 and interior knots 3, so each span is exactly one
            // accepted Bézier segment and segments join only with C0 continuity. n segments give
            // 3n+1 poles.
            return new BSpline2D([.. poles], null, [.. knots], [.. Enumerable.Range(0, knots.Count).Select(i => i == 0 || i == knots.Count - 1 ? 4 : 3)], 3, false, 0, 1);

            void Subdivide(double a, double b, GeoPoint2D startUv, GeoPoint2D endUv, int depth)
            {
                var (p, q) = (startUv, endUv); double h = b - a;
                // The inner control points come from the mapped end tangents scaled by a third of
                // the interval, as in a Hermite cubic.
                GeoPoint2D c = p + (h / 3) * Direction(p, curve.DirectionAt(a)), d = q - (h / 3) * Direction(q, curve.DirectionAt(b));
                bool valid = true;
                for (int i = 1; i < 8 && valid; i++)
                {
                    double t = i / 8.0; GeoPoint2D original = curve.PointAt(a + h * t), inverse = Inverse(original);
                    GeoPoint2D bezier = Bezier(t, p, c, d, q);
                    // A segment must match the exact inverse at 7 samples on the developed flat,
                    // the inner surface and the outer surface.
                    valid = Developed!.PointAt(bezier).Distance(new(original, 0)) <= CurveError &&
                        Inner.PointAt(bezier).Distance(Inner.PointAt(inverse)) <= CurveError &&
                        Outer.PointAt(bezier).Distance(Outer.PointAt(inverse)) <= CurveError;
                }
                if (valid) { knots.Add(b); poles.Add(c); poles.Add(d); poles.Add(q); return; }
                // Splitting at the midpoint stops with "LoftCutMapping" beyond 18 levels or 16384
                // knots.
                if (depth >= 18 || knots.Count > 16384) throw SheetMetalOperations.Error("LoftCutMapping");
                double m = (a + b) / 2; GeoPoint2D mUv = Inverse(curve.PointAt(m));
                Subdivide(a, m, p, mUv, depth + 1); Subdivide(m, b, mUv, q, depth + 1);
            }
        }
        /// <summary>
        /// Evaluates a cubic Bézier with the Bernstein weights s³, 3s²t, 3st² and t³.
        /// </summary>
        static GeoPoint2D Bezier(double t, GeoPoint2D p, GeoPoint2D c, GeoPoint2D d, GeoPoint2D q)
        {
            double s = 1 - t;
            return new(s * s * s * p.x + 3 * s * s * t * c.x + 3 * s * t * t * d.x + t * t * t * q.x,
                s * s * s * p.y + 3 * s * s * t * c.y + 3 * s * t * t * d.y + t * t * t * q.y);
        }
    }

    /// <summary>
    /// Needs RollFlatGeometry set by AcceptFlat. Throws "LoftCutMapping" if coverage, sewing or
    /// orientation cannot be established.
    /// </summary>
    internal static Solid Build(SheetMetalPart part)
    {
        Solid local = SheetMetalBending.Read(part.RollFlatGeometry);
        // Working in the roll's local frame puts the flat in the same XY coordinates as the patch
        // domains.
        local.Modify(part.Roll.Placement.GetInverse());
        FlatSheetInfo flat = SheetMetalOperations.RecognizeFlat(local, null);
        PlaneSurface plane = (PlaneSurface)flat.BaseFace.Surface;
        // Affine map from base-plane parameters to world XY, fitted from three points, so the face
        // outline becomes a shape in flat coordinates.
        ModOp2D uvFit = ModOp2D.Fit(
            [GeoPoint2D.Origin, new(1, 0), new(0, 1)],
            new GeoPoint[] { plane.PointAt(GeoPoint2D.Origin), plane.PointAt(new GeoPoint2D(1, 0)), plane.PointAt(new GeoPoint2D(0, 1)) }.Select(p => new GeoPoint2D(p.x, p.y)).ToArray(),
            false);
        SimpleShape flatShape = flat.BaseFace.Area.GetModified(uvFit);

        CompoundShape target = new([flatShape]);
        List<Face> faces = [];
        Face? outer = null;
        GeoPoint2D insidePoint = GeoPoint2D.Origin;
        GeoVector normal = GeoVector.NullVector;
        double area = 0;
        List<Patch> patches = Patches(part);
        foreach (Patch patch in patches)
        {
            // A single patch takes the whole flat. With a closed seam the domain is clipped
            // against the flat outline by IntersectSeamMaterial; otherwise an ordinary boolean
            // intersection is used.
            CompoundShape material = patches.Count == 1 ? target : part.Roll.SeamMode == SheetMetalSeamMode.Closed
                ? IntersectSeamMaterial(flatShape, patch.Domain) : CompoundShape.Intersection(target, new CompoundShape([patch.Domain]), Epsilon);
            foreach (SimpleShape region0 in material.SimpleShapes.Where(s => s.Area > 1E-9))
            {
                SimpleShape region = region0;
                region.Outline.ReduceDeadEnd(Epsilon);
                foreach (Border hole in region.Holes) hole.ReduceDeadEnd(Epsilon);
                area += region.Area;
                List<ICurve2D> caps = [];
                // Maps each border segment into the patch's (u,v). A segment whose parameter 0.37
                // lies within 2E-7 of the flat's own boundary is an edge of the sheet, so it also
                // gets a side face. Segments lying only on patch borders get none.
                Border Map(Border border) => new([.. border.Segments.Select(c =>
                {
                    ICurve2D mapped;
                    try { mapped = patch.Map(c); }
                    catch (InvalidOperationException exception)
                    {
                        exception.Data["Patch"] = $"{patches.IndexOf(patch)}; curve={c.StartPoint} -> {c.EndPoint}";
                        exception.Data["Domain"] = string.Join("; ", patch.Domain.Segments.Select(s => $"{s.StartPoint} -> {s.EndPoint}"));
                        exception.Data["Region"] = string.Join("; ", region.Segments.Select(s => $"{s.StartPoint} -> {s.EndPoint}"));
                        throw;
                    }
                    if (flatShape.Segments.Any(s => Math.Abs(s.MinDistance(c.PointAt(0.37))) < 2E-7)) caps.Add(mapped.Clone());
                    return mapped;
                })]);
                SimpleShape modeled = new(Map(region.Outline), [.. region.Holes.Select(Map)]);
                Face innerFace = Face.MakeFace(patch.Inner.Clone(), modeled), outerFace = Face.MakeFace(patch.Outer.Clone(), modeled.Clone());
                faces.Add(innerFace); faces.Add(outerFace);
                // The first patch's outer face, an interior point and the inner-to-outer vector
                // are kept to orient the sewn shell later.
                if (outer is null)
                {
                    outer = (Face)outerFace.Clone(); insidePoint = modeled.GetSomeInnerPoint();
                    normal = patch.Outer.PointAt(insidePoint) - patch.Inner.PointAt(insidePoint);
                }
                foreach (ICurve2D cap in caps)
                {
                    ICurve innerCurve = patch.Inner.Make3dCurve(cap.Clone()), outerCurve = patch.Outer.Make3dCurve(cap.Clone());
                    // Coplanar inner and outer curves give a four-edged planar side face;
                    // otherwise the side face is ruled between them.
                    if (Curves.GetCommonPlane(innerCurve, outerCurve, out Plane plane0))
                    {
                        Line start = Line.TwoPoints(innerCurve.EndPoint, outerCurve.EndPoint), end0 = Line.TwoPoints(outerCurve.StartPoint, innerCurve.StartPoint);
                        outerCurve.Reverse();
                        faces.Add(Face.MakeFace(new PlaneSurface(plane0), new ICurve[] { innerCurve, start, outerCurve, end0 }));
                    }
                    else faces.Add(Face.MakeFace(new RuledSurface(innerCurve, outerCurve), new BoundingRect(0, 0, 1, 1)));
                }
            }
        }
        // The regions' summed area must equal the flat area within max(1E-6, area·1E-9), so the
        // patches cover the flat with no gap and no overlap.
        if (outer is null || Math.Abs(area - flatShape.Area) > Math.Max(1E-6, flatShape.Area * 1E-9)) throw SheetMetalOperations.Error("LoftCutMapping");
        Shell[] sewn = Make3D.SewFaces([.. faces], 1E-6, true) ?? throw SheetMetalOperations.Error("LoftCutMapping");
        if (sewn.Length != 1 || sewn[0].OpenEdges.Length != 0) throw SheetMetalOperations.Error("LoftCutMapping");
        sewn[0].AssertOutwardOrientation();
        GeoPoint referencePoint = outer.Surface.PointAt(insidePoint);
        Face selected = null!; GeoPoint2D selectedUv = GeoPoint2D.Origin;
        // Finds the sewn face that carries the remembered outer face at the same interior point.
        foreach (Face candidate in sewn[0].Faces)
        {
            if (outer.Surface.SameGeometry(outer.Domain, candidate.Surface, candidate.Domain, Epsilon, out ModOp2D same))
            {
                GeoPoint2D uv = same * insidePoint;
                if (candidate.Area.Contains(uv, true) && candidate.Surface.PointAt(uv).Distance(referencePoint) < 1E-6) { selected = candidate; selectedUv = uv; break; }
            }
        }
        if (selected is null) throw SheetMetalOperations.Error("LoftCutMapping");
        // If that face's normal points against the inner-to-outer vector, the whole shell is
        // reversed so the outer skin faces outward.
        if (selected.Surface.GetNormal(selectedUv) * normal < 0) sewn[0].ReverseOrientation();
        Solid result = Solid.Construct();
        result.SetShell(sewn[0]);
        SheetMetalOperations.ValidateSolid(result);
        result.Modify(part.Roll.Placement);
        return result;
    }

    /// <summary>
    /// Clips the domain against the outline alone, then removes each hole of the target with a
    /// separate difference.
    /// </summary>
    private static CompoundShape IntersectSeamMaterial(SimpleShape target, SimpleShape domain)
    {
        List<SimpleShape> clipped = SheetMetalLoftParameterEditing.Clip(domain, new SimpleShape(target.Outline.Clone()));
        CompoundShape result = new([.. clipped]);
        foreach (Border hole in target.Holes) result = CompoundShape.Difference(result, new([new SimpleShape(hole.Clone())]), Epsilon);
        return result;
    }
}
