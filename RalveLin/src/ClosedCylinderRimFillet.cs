/*
 * Builds a closed shell in which a rolling-ball fillet replaces the rim where a cylindrical hole
 * meets a plane or cylinder support. Build first finds the hole face and the connected faces on
 * the same cylinder. It then walks tangent-continuous plane and cylinder faces near the rim to
 * collect candidate supports. Next it samples the rim angle, bisecting wherever FindSupport's
 * choice changes, to place knots. Each knot interval becomes a Strip whose surface rolls between
 * the offset support and the offset hole; the hole and support faces are trimmed by the strips'
 * contact curves and everything is sewn into one shell.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    /// <summary>
    /// Rolling-ball fillet along the rim of a cylindrical hole.  The rim is split into strips
    /// at the angles where the supporting plane or cylinder face changes; each strip is a
    /// rolling-ball surface between the offset support and the offset hole.
    /// </summary>
    internal static class ClosedCylinderRimFillet
    {
        /// <summary>
        /// Tolerance used for sewing and for the strict validation of the final shell.
        /// </summary>
        private const double Tol = 1e-6;

        /// <summary>
        /// Any exception from Build is traced and swallowed, so this returns false with a null
        /// result on every failure path.
        /// </summary>
        internal static bool TryCreate(Shell source, Edge selected, double radius, out Shell result)
        {
            result = null;
            try { result = Build(source, selected, radius); }
            catch (Exception ex) { Trace(ex.ToString()); }
            return result != null;
        }

        /// <summary>
        /// A candidate face paired with its surface offset by -radius; FilletCentre intersects this
        /// offset with lines parallel to the hole axis.
        /// </summary>
        private sealed class Support
        {
            internal Face Face;
            internal ISurface Offset;
        }

        /// <summary>
        /// One angular interval of the rim, with the support chosen at its midpoint, the fillet
        /// face, and the contact curves on the support (Wall) and on the hole cylinder (Hole) that
        /// later trim those faces.
        /// </summary>
        private sealed class Strip
        {
            internal double Start;
            internal double End;
            internal Support Support;
            internal Face Face;
            internal ICurve Wall;
            internal ICurve Hole;
        }

        private static Shell Build(Shell source, Edge selected, double radius)
        {
            if (radius <= 0 || selected?.Curve3D == null) return null;
            GeoPoint middle = selected.Curve3D.PointAt(0.5);
            // The hole is the real cylinder beside the edge whose normal at the edge midpoint
            // points toward the axis: the dot product with the radial vector (midpoint minus its
            // axial projection) must be negative.
            Face hole = selected.Faces.FirstOrDefault(f => f.Surface is CylindricalSurface c && c.IsRealCylinder &&
                c.GetNormal(c.PositionOf(middle)) * (middle - c.Location - (middle - c.Location) * c.Axis.Normalized * c.Axis.Normalized) < 0);
            if (hole == null) return null;
            CylindricalSurface cylinder = (CylindricalSurface)hole.Surface;
            // Only planes and cylinders are accepted as the first support because only those get
            // offset surfaces below.
            Face first = selected.OtherFace(hole);
            if (first == null || !(first.Surface is PlaneSurface || first.Surface is CylindricalSurface)) return null;
            GeoVector axis = cylinder.Axis.Normalized, x = cylinder.XAxis.Normalized, y = cylinder.YAxis.Normalized;
            // Axial height of the rim, measured from cylinder.Location along the unit axis.
            double reference = (middle - cylinder.Location) * axis;
            // side is +1 or -1 as the support normal at the rim leans along or against the axis. A
            // support parallel to the axis gives 0 and is rejected, and so is a radius above a
            // quarter of the hole radius: hole radius 8 allows at most 2.
            double side = Math.Sign(first.Surface.GetNormal(first.Surface.PositionOf(middle)) * axis);
            if (side == 0 || radius > cylinder.RadiusX * 0.25) return null;
            // Faces with the same cylinder geometry and the same parameter orientation (positive
            // determinant) as the hole; the flood fill below keeps only those connected to the
            // hole through shared edges.
            HashSet<Face> closed = new HashSet<Face>(source.Faces.Where(f => f.Surface is CylindricalSurface c && c.SameGeometry(f.Domain, cylinder, hole.Domain, 1e-8, out ModOp2D map) && map.Determinant > 0));
            HashSet<Face> selectedClosed = new HashSet<Face> { hole };
            Queue<Face> queue = new Queue<Face>(); queue.Enqueue(hole);
            while (queue.Count > 0) foreach (Edge edge in queue.Dequeue().AllEdges) foreach (Face f in edge.Faces)
                if (closed.Contains(f) && selectedClosed.Add(f)) queue.Enqueue(f);
            // Cube centred on the axis at rim height, sized by the hole radius plus three fillet
            // radii; supports whose extent misses it are not explored.
            BoundingCube zone = new BoundingCube(cylinder.Location + reference * axis, cylinder.RadiusX + radius * 3);
            HashSet<Face> supportCandidates = new HashSet<Face> { first };
            queue.Enqueue(first);
            // Breadth-first walk from the first support across plane and cylinder neighbours that
            // are not hole wall, touch the zone and meet their predecessor tangentially.
            while (queue.Count > 0)
            {
                Face from = queue.Dequeue();
                foreach (Edge edge in from.AllEdges)
                {
                    Face next = edge.OtherFace(from);
                    if (next == null || supportCandidates.Contains(next) || selectedClosed.Contains(next) ||
                        !(next.Surface is PlaneSurface || next.Surface is CylindricalSurface) || !next.GetExtent(0).Interferes(zone) || edge.Curve3D == null) continue;
                    // Samples the shared edge at parameters 0, 0.25, 0.5, 0.75 and 1; the unit
                    // normals must agree to a dot product above 0.999999999 at all five.
                    bool compatible = Enumerable.Range(0, 5).All(i =>
                    {
                        GeoPoint p = edge.Curve3D.PointAt(i / 4.0);
                        return (from.Surface.GetNormal(from.Surface.PositionOf(p)).Normalized *
                            next.Surface.GetNormal(next.Surface.PositionOf(p)).Normalized) > 0.999999999;
                    });
                    if (compatible && supportCandidates.Add(next)) queue.Enqueue(next);
                }
            }
            List<Support> supports = new List<Support>();
            foreach (Face f in supportCandidates) if (!selectedClosed.Contains(f) && (f.Surface is PlaneSurface || f.Surface is CylindricalSurface))
            {
                // Faces whose offset throws or returns null are silently left out of the supports.
                try { ISurface o = f.Surface.GetOffsetSurface(-radius); if (o != null) supports.Add(new Support { Face = f, Offset = o }); }
                catch { }
            }
            ISurface holeOffset = cylinder.GetOffsetSurface(-radius);
            // Knots are rim angles in radians; strips span consecutive knots.
            List<double> knots = new List<double> { 0 };
            Support previous = FindSupport(1e-8, supports, cylinder, x, y, axis, reference, radius, side);
            double angle = 1e-8;
            // The 256 samples sit at 2πi/256 - 1e-8, so the last one stays just short of 2π.
            for (int i = 1; i <= 256; i++)
            {
                double next = Math.PI * 2 * i / 256 - 1e-8;
                Support current = FindSupport(next, supports, cylinder, x, y, axis, reference, radius, side);
                // On a support change, 44 bisection steps shrink the sample gap of about 0.0245
                // rad to roughly 1.4e-15 before its midpoint becomes a knot.
                if (!ReferenceEquals(current, previous))
                {
                    double lo = angle, hi = next;
                    for (int j = 0; j < 44; j++)
                    {
                        double m = (lo + hi) * .5;
                        if (ReferenceEquals(FindSupport(m, supports, cylinder, x, y, axis, reference, radius, side), previous)) lo = m; else hi = m;
                    }
                    knots.Add((lo + hi) * .5);
                }
                // Adds knots at every multiple of π/4 up to 2π, so no strip spans more than an
                // eighth of the rim.
                if (i % 32 == 0) knots.Add(Math.PI * 2 * i / 256.0);
                previous = current;
                angle = next;
            }
            double[] ordered = knots.OrderBy(a => a).ToArray();
            // Sorting and dropping knots within 1e-7 of their predecessor merges a bisection knot
            // that lands on a π/4 knot.
            knots = ordered.Where((a, i) => i == 0 || a - ordered[i - 1] > 1e-7).ToList();
            // Rejects the rim unless at least one strip rests on a cylindrical support.
            if (!Enumerable.Range(1, knots.Count - 1).Any(i => FindSupport((knots[i - 1] + knots[i]) * 0.5, supports, cylinder, x, y, axis, reference, radius, side).Face.Surface is CylindricalSurface)) return null;

            List<Strip> strips = new List<Strip>();
            for (int s = 1; s < knots.Count; s++)
            {
                double start = knots[s - 1], end = knots[s];
                Support supportSet = FindSupport((start + end) * 0.5, supports, cylinder, x, y, axis, reference, radius, side);
                // The centreline is sampled at 33 points, 32 equal angular steps across the strip.
                System.Func<int, GeoPoint> Centreline = i => FilletCentre(start + (end - start) * i / 32.0, supportSet, cylinder, x, y, axis, reference, radius);
                List<GeoPoint> centreline = Enumerable.Range(0, 33).Select(Centreline).ToList();
                BoundingRect sr = BoundingRect.EmptyBoundingRect, hr = BoundingRect.EmptyBoundingRect;
                foreach (GeoPoint p in centreline)
                {
                    GeoPoint2D spuv = supportSet.Offset.PositionOf(p), hpuv = holeOffset.PositionOf(p);
                    // AdjustPeriodic moves each new uv onto the period already covered by the
                    // range, so the bounding rectangles do not wrap around a seam.
                    if (!sr.IsEmpty()) SurfaceHelper.AdjustPeriodic(supportSet.Offset, sr, ref spuv);
                    if (!hr.IsEmpty()) SurfaceHelper.AdjustPeriodic(holeOffset, hr, ref hpuv);
                    sr.MinMax(spuv);
                    hr.MinMax(hpuv);
                }
                ISurface offsetSupport = supportSet.Offset.Clone();
                ISurface offsetHole = holeOffset.Clone();
                // Spine through the centre points, held on both offset surfaces within the
                // collected parameter ranges.
                ICurve spineBase = new InterpolatedDualSurfaceCurve(offsetSupport, sr, offsetHole, hr,
                    centreline, null, null, false);
                // Projecting the spine onto the unoffset support and hole yields the contact
                // curves that bound the fillet.
                ICurve2D spSpine = new ProjectedCurve(spineBase, supportSet.Face.Surface.Clone(), true, sr, 1e-10);
                ICurve2D holeSpine = new ProjectedCurve(spineBase, cylinder.Clone(), true, hr, 1e-10);
                GeoPoint contactSupport = supportSet.Face.Surface.PointAt(spSpine.StartPoint);
                GeoPoint contactHole = cylinder.PointAt(holeSpine.StartPoint);
                // Start cross-section: an arc of the fillet radius in the plane of toSupport and
                // its in-plane perpendicular, sweeping the angle between the two contact
                // directions; the clamp keeps rounding inside Acos's domain.
                GeoVector toSupport = (contactSupport - spineBase.StartPoint).Normalized;
                GeoVector toHole = (contactHole - spineBase.StartPoint).Normalized;
                GeoVector bisector = toSupport ^ toHole;
                Ellipse circle = Ellipse.Construct();
                circle.SetArcPlaneCenterRadiusAngles(new Plane(spineBase.StartPoint, toSupport, bisector ^ toSupport),
                    spineBase.StartPoint, radius, 0, Math.Acos(Math.Max(-1, Math.Min(1, toSupport * toHole))));
                RollingBallFilletSurface surface = new RollingBallFilletSurface(
                    spineBase, offsetSupport, offsetHole, supportSet.Face.Surface.Clone(), cylinder.Clone(),
                    spSpine, holeSpine, radius, circle);
                // Flips the fillet when its normal at (0, 0.5) opposes the support normal at the
                // wall contact midpoint.
                if (surface.GetNormal(new GeoPoint2D(0, .5)) * supportSet.Face.Surface.GetNormal(spSpine.PointAt(0.5)) < 0)
                    surface.ReverseOrientation();
                // The fillet face covers the whole unit square of its parameter space.
                Face strip = Face.MakeFace(surface, new SimpleShape(new Border(new GeoPoint2D(0, 0), new GeoPoint2D(1, 0), new GeoPoint2D(1, 1), new GeoPoint2D(0, 1), new GeoPoint2D(0, 0))));
                strip.CopyAttributes(first);
                ICurve wall = new SurfaceCurve(supportSet.Face.Surface.Clone(), spSpine), hole3 = new SurfaceCurve(cylinder.Clone(), holeSpine);
                strips.Add(new Strip { Start = start, End = end, Support = supportSet, Face = strip, Wall = wall, Hole = hole3 });
                Trace("strip " + start + " -> " + end + " support=" + Array.IndexOf(source.Faces, supportSet.Face) + " " + supportSet.Face.Surface.GetType().Name);
            }
            List<Face> pieces = new List<Face>();
            foreach (Face face in source.Faces)
            {
                // A face that is both hole wall and support takes the support branch.
                bool sel = selectedClosed.Contains(face), sup = strips.Any(s => s.Support.Face == face);
                if (!sel && !sup) pieces.Add((Face)face.Clone()); else
                {
                    CompoundShape area = new CompoundShape(new[] { face.Area.Clone() });
                    if (sup)
                    {
                        // Every strip's wall curve is projected into this face, and all of them
                        // must chain into one loop; the region inside it is removed.
                        ICurve2D[] wall = strips.Select(s => new ProjectedCurve(s.Wall, face.Surface.Clone(), true, face.Domain, 1e-10)).ToArray();
                        Border wallArea = Border.FromUnorientedList(wall, true);
                        if (wallArea == null) throw new InvalidOperationException("wall contact loop");
                        area = CompoundShape.Difference(area, new CompoundShape(new[] { new SimpleShape(wallArea) }), 1e-8);
                    }
                    else foreach (var strip in strips)
                    {
                        ICurve2D bottom = new ProjectedCurve(strip.Hole, face.Surface.Clone(), true, face.Domain, 1e-10);
                        SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, bottom);
                        GeoPoint2D a = bottom.StartPoint, b = bottom.EndPoint;
                        // The removed band runs from the hole contact curve to 5 units beyond the
                        // domain edge on the support side: with side > 0 and Top 10 it reaches 15.
                        double height = side > 0 ? face.Domain.Top + 5 : face.Domain.Bottom - 5;
                        Border holeArea = Border.FromUnorientedList(new ICurve2D[] { bottom, new Line2D(b, new GeoPoint2D(b.x, height)), new Line2D(new GeoPoint2D(b.x, height), new GeoPoint2D(a.x, height)), new Line2D(new GeoPoint2D(a.x, height), a) }, true);
                        if (holeArea == null) throw new InvalidOperationException("hole contact strip");
                        area = CompoundShape.Difference(area, new CompoundShape(new[] { new SimpleShape(holeArea) }), 1e-8);
                    }
                    if (area == null) throw new InvalidOperationException("support trim");
                    // Each disjoint piece of the trimmed area becomes its own face with the
                    // original attributes.
                    foreach (SimpleShape part in area.SimpleShapes) { Face f = Face.MakeFace(face.Surface.Clone(), part); f.CopyAttributes(face); pieces.Add(f); }
                    Trace("trimmed " + Array.IndexOf(source.Faces, face) + " pieces=" + area.SimpleShapes.Length);
                }
            }
            pieces.AddRange(strips.Select(s => s.Face));
            Trace("sewing faces=" + pieces.Count);
            Shell[] shells = Make3D.SewFaces(pieces.ToArray(), Tol, false);
            // When sewing yields one open shell, free edges and faces with invalid loops are
            // traced before the throw below.
            if (shells != null && shells.Length == 1 && !shells[0].IsClosed)
            {
                foreach (Edge edge in shells[0].Edges.Where(e => e.SecondaryFace == null))
                    Trace("OPEN face=" + Array.IndexOf(shells[0].Faces, edge.PrimaryFace) + " " +
                        edge.PrimaryFace.Surface.GetType().Name + " " + edge.Curve3D?.GetType().Name + " " +
                        edge.Curve3D?.StartPoint + " -> " + edge.Curve3D?.EndPoint);
                foreach (Face face in shells[0].Faces)
                    if (!BRepDiagnostics.ValidateFaceLoopsStrict(face, Tol, out string diagnostic))
                        Trace("LOOP " + Array.IndexOf(shells[0].Faces, face) + " " + diagnostic);
            }
            // Succeeds only with exactly one closed shell that also passes strict validation.
            if (shells == null || shells.Length != 1 || !shells[0].IsClosed)
                throw new InvalidOperationException("rim did not close: " + shells?.Length);
            if (!BRepDiagnostics.ValidateShellStrict(shells[0], Tol, out string final)) throw new InvalidOperationException(final);
            Trace("closed " + shells[0].Faces.Length);
            return shells[0];
        }

        private static void Trace(string text)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                Console.Error.WriteLine("[ClosedCylinderRim] " + text);
        }

        /// <summary>
        /// Places the centre on the circle of radius hole radius plus fillet radius around the axis
        /// (hole radius 10, fillet 1, angle 0 gives 11 along x), then slides along the axis onto
        /// the offset support.
        /// </summary>
        private static GeoPoint FilletCentre(double angle, Support support, CylindricalSurface cylinder,
            GeoVector x, GeoVector y, GeoVector axis, double reference, double radius)
        {
            GeoPoint start = cylinder.Location + (cylinder.RadiusX + radius) * (Math.Cos(angle) * x + Math.Sin(angle) * y);
            GeoPoint2D[] hit = support.Offset.GetLineIntersection(start, axis);
            if (hit == null || hit.Length == 0) throw new InvalidOperationException("offset support misses hole centre line");
            // Pick the intersection on the local rolling-ball branch.
            return hit.Select(uv => support.Offset.PointAt(uv)).OrderBy(p => Math.Abs((p - cylinder.Location) * axis - reference)).First();
        }

        /// <summary>
        /// Picks, among supports whose centre at this angle is valid, the one whose centre height
        /// is closest to the target; throws when none qualify, which aborts Build.
        /// </summary>
        private static Support FindSupport(double angle, List<Support> supports, CylindricalSurface cylinder,
            GeoVector x, GeoVector y, GeoVector axis, double reference, double radius, double side)
        {
            Support best = null;
            double error = double.MaxValue;
            foreach (Support candidate in supports)
            {
                GeoPoint centre;
                try { centre = FilletCentre(angle, candidate, cylinder, x, y, axis, reference, radius); }
                catch { continue; }
                double height = (centre - cylinder.Location) * axis;
                // Centres more than 2.5 radii from rim height belong to another branch of the
                // offset.
                if (Math.Abs(height - reference) > 2.5 * radius) continue;
                GeoPoint2D uv = candidate.Offset.PositionOf(centre);
                SurfaceHelper.AdjustPeriodic(candidate.Face.Surface, candidate.Face.Domain, ref uv);
                GeoPoint source = candidate.Face.Surface.PointAt(uv);
                // Mapping the centre back onto the original face must land exactly one radius away
                // (within 1e-8), so the offset point really comes from this face.
                if (Math.Abs((source | centre) - radius) > 1e-8) continue;
                // The support normal must lean toward side times the axis by at least 0.5, within
                // 60 degrees.
                if (side * (candidate.Face.Surface.GetNormal(uv).Normalized * axis) < 0.5) continue;
                if (candidate.Face.Area.GetPosition(uv, 1e-12) != Border.Position.Inside &&
                    candidate.Face.Area.GetPosition(uv, 1e-12) != Border.Position.OnCurve) continue;
                // The target height is reference - side*radius: with reference 20, side +1 and
                // radius 2 the best centre sits at height 18.
                double score = Math.Abs(height - reference + side * radius);
                if (score < error) { best = candidate; error = score; }
            }
            return best ?? throw new InvalidOperationException("no finite rolling support at " + angle);
        }
    }
}
