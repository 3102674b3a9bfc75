/*
 * Converts an ordinary solid shaped as an open box (a floor plate with up to four upright walls of
 * one thickness) into a sheet-metal part with 90-degree bends. Convert measures the box in a frame
 * built from the chosen bottom face and reads each wall's extent. It then rebuilds the expected
 * shape from those numbers with RectangularBoundary and requires SamePlanarBoundary to find it
 * identical to the source. Only after that match does it lay out a shrunken base plate and one
 * bend with a flat flange strip per wall, then build and store the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.SheetMetal;

public static class SheetMetalBoxConversion
{
    const double Tolerance = 1e-6;

    /// <summary>
    /// Measured wall on one side of the box: Outside is the outer plane's corner at
    /// along-coordinate 0, Span the full side length, From/To the wall's extent along Along, Height
    /// its top above the floor bottom.
    /// </summary>
    sealed class Wall
    {
        internal GeoPoint Outside;
        internal GeoVector Outward;
        internal GeoVector Along;
        internal double Span, From, To, Height;
    }

    /// <summary>
    /// Accepts lines, surface curves with a straight center line, and curves lying on two planes
    /// whose normals are not parallel, since two such planes meet in a straight line.
    /// </summary>
    static bool IsStraight(Edge edge)
    {
        if (edge.Curve3D is not Line)
        {
            if (edge.Curve3D is SurfaceCurve surfaceCurve && surfaceCurve.TryGetCenterLineLine(out _)) return true;
            if (edge.Curve3D is InterpolatedDualSurfaceCurve dual
                && dual.Surface1 is PlaneSurface plane1 && dual.Surface2 is PlaneSurface plane2)
            {
                GeoVector n1 = plane1.Normal.Normalized, n2 = plane2.Normal.Normalized;
                GeoVector cross = n1 ^ n2;
                if (cross.Length > 1e-9) return true;
            }
            return false;
        }
        return true;
    }

    /// <summary>
    /// Compares two face sets as planar regions, so a side split into several faces still matches
    /// one larger face with the same outline.
    /// </summary>
    static bool SamePlanarBoundary(IEnumerable<Face> a, IEnumerable<Face> b)
    {
        CompoundShape Region(Face face, PlaneSurface metric)
        {
            // Each edge contributes its start vertex in the face's orientation, giving an exact
            // polygon because every edge was already checked to be straight.
            Border Bound(Edge[] edges) => Border.MakePolygon(edges.Select(e => metric.PositionOf(e.StartVertex(face).Position)).ToArray());
            return new CompoundShape(new SimpleShape(Bound(face.OutlineEdges),
                Enumerable.Range(0, face.HoleCount).Select(i => Bound(face.GetHoleEdgesReference(i))).ToArray()));
        }

        bool Covered(IEnumerable<Face> first, IEnumerable<Face> second)
        {
            foreach (Face first1 in first)
            {
                PlaneSurface p = (PlaneSurface)first1.Surface;
                GeoVector u = p.DirectionX.Normalized;
                // Rebuilds the face's plane with orthonormal axes so that 2D areas measured in it
                // equal true areas.
                PlaneSurface metric = new PlaneSurface(new Plane(p.Location, u, p.Normal.Normalized ^ u));
                if (!p.SameGeometry(first1.Domain, metric, first1.Domain, Tolerance, out ModOp2D _)) return false;
                CompoundShape one = Region(first1, metric);
                CompoundShape other = null;
                foreach (Face second1 in second)
                {
                    PlaneSurface s = (PlaneSurface)second1.Surface;
                    // Faces pointing the opposite way are skipped, so the top and bottom of a
                    // plate are matched separately.
                    if (p.Normal.Normalized * s.Normal.Normalized < 1 - 1e-9 ||
                        !s.SameGeometry(second1.Domain, metric, second1.Domain, Tolerance, out _)) continue;
                    CompoundShape next = Region(second1, metric);
                    other = other == null ? next : CompoundShape.Union(other, next, 1e-8);
                }
                // Any face whose region is not covered by the matching coplanar faces, to within a
                // tiny area, makes the sets differ.
                if (other == null || CompoundShape.Difference(one, other, 1e-8).Area > 1e-7) return false;
            }
            return true;
        }

        // Checking both directions means neither set may hold area the other lacks.
        return Covered(a, b) && Covered(b, a);
    }

    /// <summary>
    /// Builds the ideal box as axis-aligned slabs in local coordinates: the floor spans width by
    /// depth by t, and each wall is a t-thick slab from t up to its Height over its From..To range.
    /// </summary>
    static List<Face> RectangularBoundary(Wall[] walls, double width, double depth, double height, double t,
        GeoPoint origin, GeoVector x, GeoVector y, GeoVector n)
    {
        List<double[]> boxes = [[0, width, 0, depth, 0, t]];
        for (int i = 0; i < 4; i++)
        {
            Wall w = walls[i];
            if (w != null)
                boxes.Add(i is 0 ? [width - t, width, w.From, w.To, t, w.Height] :
                    i is 1 ? [0, t, w.From, w.To, t, w.Height] :
                    i is 2 ? [w.From, w.To, depth - t, depth, t, w.Height] : [w.From, w.To, 0, t, t, w.Height]);
        }
        // Sorted distinct coordinates on one axis; values within Tolerance of the last kept one
        // merge, so 0, 2, 2.0000001, 100 becomes 0, 2, 100.
        static double[] Edges(int axis, List<double[]> boxes)
        {
            var values = new List<double>();
            foreach (double v in boxes.SelectMany(b => new[] { b[axis * 2], b[axis * 2 + 1] }).OrderBy(v => v))
                if (values.Count == 0 || v - values[^1] > Tolerance) values.Add(v);
            return [.. values];
        }
        double[] xs = Edges(0, boxes), ys = Edges(1, boxes), zs = Edges(2, boxes);
        // The coordinates cut space into a grid; a cell is filled when its center lies strictly
        // inside some slab, which is exact because a center never sits on a grid line.
        bool[,,] cells = new bool[xs.Length - 1, ys.Length - 1, zs.Length - 1];
        for (int i = 0; i < xs.Length - 1; i++)
        for (int j = 0; j < ys.Length - 1; j++)
        for (int k = 0; k < zs.Length - 1; k++)
        {
            double px = (xs[i] + xs[i + 1]) / 2, py = (ys[j] + ys[j + 1]) / 2, pz = (zs[k] + zs[k + 1]) / 2;
            cells[i, j, k] = boxes.Any(b => px > b[0] && px < b[1] && py > b[2] && py < b[3] && pz > b[4] && pz < b[5]);
        }
        // Cells outside the grid count as empty, so faces on the outer hull are emitted.
        bool Filled(int i, int j, int k) => i >= 0 && j >= 0 && k >= 0 &&
            i < xs.Length - 1 && j < ys.Length - 1 && k < zs.Length - 1 && cells[i, j, k];
        var faces = new List<Face>();
        GeoPoint Point(double a, double b, double c) => origin + a * x + b * y + c * n;
        void AddFace(GeoPoint at, GeoVector u, GeoVector v, double a, double b)
        {
            faces.Add(Face.MakeFace(new PlaneSurface(new Plane(at, u, v)), new SimpleShape(
                Border.MakeRectangle(0, a, 0, b))));
        }
        for (int i = 0; i < xs.Length - 1; i++)
        for (int j = 0; j < ys.Length - 1; j++)
        for (int k = 0; k < zs.Length - 1; k++)
        {
            if (!cells[i, j, k]) continue;
            double dx = xs[i + 1] - xs[i], dy = ys[j + 1] - ys[j], dz = zs[k + 1] - zs[k];
            GeoPoint p = Point(xs[i], ys[j], zs[k]);
            // A rectangle is emitted on each side of a filled cell whose neighbour is empty.
            // Because x, y, n form a right-handed frame (x ^ y = n), each u, v pair is ordered so
            // u ^ v points out of the cell.
            if (!Filled(i - 1, j, k)) AddFace(p, n, y, dz, dy); if (!Filled(i + 1, j, k)) AddFace(p + dx * x, y, n, dy, dz);
            if (!Filled(i, j - 1, k)) AddFace(p, x, n, dx, dz); if (!Filled(i, j + 1, k)) AddFace(p + dy * y, n, x, dz, dx);
            if (!Filled(i, j, k - 1)) AddFace(p, y, x, dy, dx); if (!Filled(i, j, k + 1)) AddFace(p + dz * n, x, y, dx, dy);
        }
        return faces;
    }

    public static Solid Convert(Solid source, Face bottom, SheetMetalRules rules, double gap, bool checkThickness = false)
    {
        rules.Validate();
        // The checks run before any geometry is read, so a sheet-metal part or invalid solid never
        // reaches the measuring code.
        SheetMetalOperations.ValidateSolid(source);
        if (SheetMetalPart.Read(source) != null) throw SheetMetalOperations.Error("BoxOrdinaryOnly");
        Shell shell = source.Shells[0];
        if (bottom == null || !shell.Faces.Contains(bottom) || bottom.Surface is not PlaneSurface bottomP ||
            bottom.HoleCount != 0 || bottom.OutlineEdges.Length < 4 || bottom.OutlineEdges.Any(e => !IsStraight(e)))
            throw SheetMetalOperations.Error("BoxBottomFace");
        if (shell.Faces.Any(f => f.Surface is not PlaneSurface) || shell.Edges.Any(e => !IsStraight(e)))
            throw SheetMetalOperations.Error("BoxShapeOnly");
        GeoPoint[] points = shell.Edges.SelectMany(e => new[] { e.Vertex1.Position, e.Vertex2.Position }).ToArray();
        Edge longest = bottom.OutlineEdges.OrderByDescending(e => e.Curve3D.Length).First();
        GeoPoint reference = longest.Vertex1.Position;
        GeoVector n = bottomP.Normal.Normalized;
        // Flips n toward the side where the solid lies. For example, if projections onto the
        // bottom normal span -50 to 0, |0| < |-50| and n turns to point into the box.
        if (Math.Abs(points.Max(p => (p - reference) * n)) < Math.Abs(points.Min(p => (p - reference) * n))) n = -n;
        GeoVector x = (longest.Vertex2.Position - reference).Normalized;
        // Makes the largest-magnitude component of x positive, so the frame does not depend on
        // which way the longest edge runs.
        if (new[] { x.x, x.y, x.z }.OrderByDescending(Math.Abs).First() < 0) x = -x;
        GeoVector y = (n ^ x).Normalized;
        GeoVector[] axis = [x, y, n];
        // Every face must be perpendicular to one of the three frame axes.
        foreach (Face face in shell.Faces)
            if (!axis.Any(direction => Math.Abs(((PlaneSurface)face.Surface).Normal.Normalized * direction) > 1 - 1e-9))
                throw SheetMetalOperations.Error("BoxShapeOnly");
        // Distinct offsets of faces perpendicular to a direction, measured from the reference
        // point and merged within Tolerance.
        double[] levels(GeoVector direction)
        {
            var values = new List<double>();
            foreach (double level in shell.Faces.Where(f => Math.Abs(((PlaneSurface)f.Surface).Normal.Normalized * direction) > 1 - 1e-9)
                .Select(f => (((PlaneSurface)f.Surface).Location - reference) * direction).OrderBy(v => v))
                if (values.Count == 0 || level - values[^1] > Tolerance) values.Add(level);
            return [.. values];
        }
        double[] z = levels(n);
        if (z.Length < 3) throw SheetMetalOperations.Error("BoxShapeOnly");
        // The chosen bottom face lies at level 0, so it must be one of the two lowest levels.
        if (Math.Abs(z[0]) > Tolerance && Math.Abs(z[1]) > Tolerance) throw SheetMetalOperations.Error("BoxBottomFace");
        double minX = points.Min(p => (p - reference) * x), maxX = points.Max(p => (p - reference) * x);
        double minY = points.Min(p => (p - reference) * y), maxY = points.Max(p => (p - reference) * y);
        // t is the floor thickness between the two lowest levels, and height is the third level,
        // the lowest top above the floor.
        double t = z[1] - z[0], width = maxX - minX, depth = maxY - minY, height = z[2] - z[0];
        if (t <= Tolerance || width <= t || depth <= t || height <= t) throw SheetMetalOperations.Error("BoxShapeOnly");
        if (checkThickness && Math.Abs(rules.Thickness - t) > Tolerance) throw SheetMetalOperations.Error("ThicknessMismatch");
        GeoPoint origin = reference + minX * x + minY * y + z[0] * n;
        GeoPoint At(double u, double v, double z) => origin + u * x + v * y + z * n;
        // A side has a wall only if an inward-facing face sits t inside its outer plane and
        // reaches above the floor; otherwise null is returned.
        Wall wall(GeoPoint outside, GeoVector outward, GeoVector along, double span)
        {
            if (!shell.Faces.Any(f => ((PlaneSurface)f.Surface).Normal.Normalized * outward < -1 + 1e-9 &&
                Math.Abs((((PlaneSurface)f.Surface).Location - (outside - t * outward)) * outward) < Tolerance &&
                f.Vertices.Any(v => (v.Position - origin) * n > t + Tolerance)))
                return null;
            Face[] outer = [.. shell.Faces.Where(f => ((PlaneSurface)f.Surface).Normal.Normalized * outward > 1 - 1e-9 &&
                Math.Abs((((PlaneSurface)f.Surface).Location - outside) * outward) < Tolerance)];
            double top = outer.SelectMany(f => f.Vertices).Max(v => (v.Position - origin) * n);
            // From and To come from the outer faces' vertices at the wall's top height, projected
            // on Along.
            double[] lengths = [.. outer.SelectMany(f => f.Vertices).Where(v => Math.Abs((v.Position - origin) * n - top) < Tolerance)
                .Select(v => (v.Position - outside) * along)];
            if (lengths.Length < 2 || lengths.Max() - lengths.Min() <= Tolerance) throw SheetMetalOperations.Error("BoxShapeOnly");
            return new Wall { Outside = outside, Outward = outward, Along = along, Span = span, From = lengths.Min(), To = lengths.Max(), Height = top };
        }
        // Order matters for the index tests below: 0 is +x, 1 is -x, 2 is +y, 3 is -y. Each wall's
        // Along points from the origin side.
        Wall[] walls = [wall(At(width, 0, 0), x, y, depth), wall(At(0, 0, 0), -x, y, depth),
            wall(At(0, depth, 0), y, x, width), wall(At(0, 0, 0), -y, x, width)];
        if (walls.All(w => w == null)) throw SheetMetalOperations.Error("BoxShapeOnly");
        // A neighbouring wall exists at the along-start corner: the -y wall for x walls, the -x
        // wall for y walls.
        bool WallWithJoint(int i) => walls[i < 2 ? 3 : 1] != null;
        // A neighbouring wall exists at the along-end corner: the +y wall for x walls, the +x wall
        // for y walls.
        bool WallDepthWithJoint(int i) => walls[i < 2 ? 2 : 0] != null;
        for (int i = 0; i < 4; i++)
        {
            Wall w = walls[i];
            // Walls must stay within their side, and any end without a neighbouring wall must
            // reach the corner.
            if (w != null && (w.From < -Tolerance || w.To > w.Span + Tolerance ||
                (!WallWithJoint(i) && Math.Abs(w.From) > Tolerance) ||
                (!WallDepthWithJoint(i) && Math.Abs(w.To - w.Span) > Tolerance)))
                throw SheetMetalOperations.Error("BoxShapeOnly");
        }
        List<Face> expected = RectangularBoundary(walls, width, depth, height, t, origin, x, y, n);
        if (!SamePlanarBoundary(shell.Faces, expected)) throw SheetMetalOperations.Error("BoxShapeOnly");
        // For a 90-degree bend the outer wall face lies radius + t beyond where the flat ends.
        // With t = 2 and radius = 1, a 100-wide base with both x walls runs from 3 to 97.
        double radius = rules.Radius, step = radius + t;
        double leftInset = walls[1] != null ? step : 0, rightCut = width - (walls[0] != null ? step : 0);
        double backInset = walls[3] != null ? step : 0, frontCut = depth - (walls[2] != null ? step : 0);
        bool HasBend(int i) => walls[i] != null && (WallWithJoint(i) || WallDepthWithJoint(i));
        // The corner gap must be positive and finite, and no wider than twice the radius when any
        // wall meets a neighbour.
        if (!double.IsFinite(gap) || gap <= Tolerance || (Enumerable.Range(0, 4).Any(HasBend) && gap > radius * 2) ||
            rightCut - leftInset <= Tolerance || frontCut - backInset <= Tolerance || height <= step + Tolerance)
            throw SheetMetalOperations.Error("BoxBendSize");

        // Works on a copy, so the caller's rules keep their thickness while the part uses the
        // measured t.
        SheetMetalRules box = rules.Clone();
        box.Thickness = t;
        Solid flat = Make3D.MakeBox(At(leftInset, backInset, 0), (rightCut - leftInset) * x, (frontCut - backInset) * y, t * n);
        var part = new SheetMetalPart { Rules = box, BaseGeometry = SheetMetalBending.Snapshot(flat) };
        for (int i = 0; i < 4; i++)
        {
            Wall w = walls[i];
            if (w == null) continue;
            // Each end that meets a neighbour is pulled back by t + gap / 2. With t = 2 and gap =
            // 1, a wall starting at 0 starts at 2.5.
            double start = Math.Max(w.From, WallWithJoint(i) ? t + gap / 2 : 0);
            double end = Math.Min(w.To, w.Span - (WallDepthWithJoint(i) ? t + gap / 2 : 0));
            // The bend line is clipped to the base plate's edge along that side.
            double rangeFrom = Math.Max(i < 2 ? backInset : leftInset, start);
            double rangeTo = Math.Min(i < 2 ? frontCut : rightCut, end);
            if (rangeTo - rangeFrom <= Tolerance || w.Height <= step + Tolerance)
                throw SheetMetalOperations.Error("BoxBendSize");
            // The bend line starts on the top face of the plate edge, step inside the wall's outer
            // plane.
            GeoPoint flange = w.Outside - step * w.Outward + rangeFrom * w.Along + t * n;
            GeoVector along = (rangeTo - rangeFrom) * w.Along;
            GeoVector outward = w.Outward;
            var p = new SheetMetalBend { Start = SheetMetalBend.Pack(flange), Along = SheetMetalBend.Pack(along),
                Outward = SheetMetalBend.Pack(outward), Normal = SheetMetalBend.Pack(n), Angle = 90,
                Radius = radius, Thickness = t, KFactor = rules.EffectiveK(t, radius, 90), Length = w.Height - step };
            // The flange's flat strip lies at floor level beyond the bend's Allowance. It is
            // shifted to the wall's own start, so it may differ in width from the bend line.
            GeoPoint strip = flange + p.Allowance * outward - t * n + (start - rangeFrom) * w.Along;
            Solid flange3 = Make3D.MakeBox(strip, p.Length * outward, (end - start) * w.Along, t * n);
            p.MovingFlatGeometry = SheetMetalBending.Snapshot(flange3);
            part.Bends.Add(p);
        }
        Solid near = SheetMetalBending.Build(part, false), far = SheetMetalBending.Build(part, true);
        // Only the near build (second argument false) is stored with the source and part, and it
        // is the result.
        SheetMetalBending.Store(near, source, part, false);
        return near;
    }
}
