/*
 * Edits a sheet-metal part locally from selected planar faces, either by translating them (Move)
 * or rotating them (Taper), and can also resize a box-shaped folded part. Each public edit first
 * calls Prepare, which brings the part in line with the current solid and rebuilds its developed
 * regions. LocateRegions then maps every selected face to the region or regions it overlaps. The
 * edit works on each region's stored flat geometry in developed coordinates, using Placement and
 * its inverse to convert between the folded and developed frames. Finish then rebuilds and stores
 * the result, and any violated condition raises SheetMetalOperations.Error with a key naming the
 * edit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    /// <summary>面選択からの折曲げ板の局所編集</summary>
    public static class SheetMetalFaceEditing
    {
        /// <summary>
        /// Resizes a box whose walls hang off a flat base: the one wall the movement pushes is
        /// translated, and the base and the side walls beside it are stretched by the same amount.
        /// Returns false when the selection does not fit this case, so Move falls back to ordinary
        /// face moves. Throws when the selection fits only partly, for example when two walls are
        /// pushed at once.
        /// </summary>
        static bool TryResizeBox(Solid source, SheetMetalPart part, IReadOnlyList<Face> selected, GeoVector movement,
            out Solid result)
        {
            result = null;
            // Only a fully folded part with no suppressed bends and a movement longer than 1e-7
            // qualifies.
            if (part.State != "Folded" || part.SuppressedBends.Count > 0 || movement.Length < 1e-7 || selected.Count == 0) return false;
            // Root bends are bends with no parent, i.e. the walls attached straight to the base;
            // two to four of them make a box.
            var roots = Enumerable.Range(0, part.Bends.Count).Where(i => part.Bends[i].ParentBend == null).ToArray();
            if (roots.Length < 2 || roots.Length > 4) return false;
            // Walks the parent chain up to a bend with no parent, so a child flange counts as part
            // of its root wall.
            int RootBend(int index)
            {
                while (part.Bends[index].ParentBend != null) index = part.Bends[index].ParentBend.Value;
                return index;
            }
            // moving is the root wall being pushed (-1 until one is found); coupled collects every
            // root touched by the selection.
            int moving = -1;
            var coupled = new HashSet<int>();
            foreach (var face in selected)
            {
                if (!(face.Surface is PlaneSurface plane)) return false;
                foreach (var region in LocateRegions(part, face))
                {
                    // A face that lies on the base region rules out a box resize.
                    if (region.Bend < 0) return false;
                    int root = RootBend(region.Bend);
                    coupled.Add(root);
                    var normal = (Placement(part, region) * part.Bends[region.Bend].N);
                    if (region.Curved) continue;
                    // Only a flat panel face parallel to the wall's placed N direction, with
                    // movement along that root's U, counts as pushing the wall; other faces only
                    // add their root to coupled.
                    if (Math.Abs(normal.Normalized * plane.Normal.Normalized) <= 0.999999) continue;
                    if (Math.Abs(part.Bends[root].U.Normalized * movement.Normalized) <= 0.999999) continue;
                    if (moving >= 0 && moving != root) throw SheetMetalOperations.Error("SheetBoxResize");
                    moving = root;
                }
            }
            if (moving < 0) return false;
            // Selected faces on any wall other than the pushed one make the request ambiguous, so
            // it throws instead of falling back.
            if (coupled.Any(i=>i!=moving))
                throw SheetMetalOperations.Error("SheetBoxResize");
            var bend = part.Bends[moving];
            var u = bend.U.Normalized;
            var n = bend.N.Normalized;
            foreach (var i in roots)
            {
                var ro = part.Bends[i];
                // Every root must share the pushed root's N direction and origin plane, and its U
                // or Axis must be parallel to u, so walls stand either across or along the
                // movement.
                if (ro.N.Normalized * n < 0.999999 || Math.Abs((ro.Origin - bend.Origin) * n) > 1e-6
                    || (Math.Abs(ro.U.Normalized * u) < 0.999999 && Math.Abs(ro.Axis.Normalized * u) < 0.999999))
                    throw SheetMetalOperations.Error("SheetBoxResize");
            }
            // Exactly one region with Bend < 0 (the base) is required, and it must be stored as
            // one piece.
            var broad = part.DevelopedRegions.Single(r => r.Bend < 0);
            if (broad.Geometry.Count != 1) throw SheetMetalOperations.Error("SheetBoxResize");
            var flat = SheetMetalBending.Read(broad.Geometry[0]);
            var baseFace = SheetMetalOperations.RecognizeFlat(flat).BaseFace;
            var edges = baseFace.OutlineEdges;
            // The base outline needs at least four edges and all of them straight, as
            // StretchBoxEnd requires.
            if (edges.Length < 4 || edges.Any(e => !StraightBoxEdge(e))) throw SheetMetalOperations.Error("SheetBoxResize");
            foreach (var i in roots)
            {
                var ro = part.Bends[i];
                var d = ro.U.Normalized;
                // Each root origin must sit on the outermost extent of the base along that root's
                // U (the largest vertex projection is 0), and a base edge must lie on that line.
                if (Math.Abs(baseFace.Vertices.Max(v => (v.Position - ro.Origin) * d)) > 1e-6 || !edges.Any(e =>
                    Math.Abs((e.Vertex1.Position - ro.Origin) * d) < 1e-6 && Math.Abs((e.Vertex2.Position - ro.Origin) * d) < 1e-6))
                    throw SheetMetalOperations.Error("SheetBoxResize");
            }
            foreach (var region in part.DevelopedRegions)
            {
                int rootRegion = region.Bend < 0 ? -1 : RootBend(region.Bend);
                bool movingRegion = rootRegion == moving;
                // The regions to stretch are the base and the walls whose bend axis runs along u;
                // the wall opposite the pushed one matches neither test and stays in place.
                bool end = rootRegion < 0 || Math.Abs(part.Bends[rootRegion].Axis.Normalized * u) > 0.999999;
                if (!movingRegion && !end) continue;
                // Child bends on a stretched wall must also run along u, otherwise stretching
                // would distort them.
                if (end && region.Bend >= 0 && Math.Abs(part.Bends[region.Bend].Axis.Normalized*u)<0.999999) throw SheetMetalOperations.Error("SheetBoxResize");
                if (region.Geometry.Count != 1) throw SheetMetalOperations.Error("SheetBoxResize");
                var solid = SheetMetalBending.Read(region.Geometry[0]);
                // The pushed wall, including its child flanges, moves rigidly, while the base and
                // side walls grow or shrink by the movement's component along u.
                if (movingRegion) solid.Modify(ModOp.Translate(movement));
                else solid = StretchBoxEnd(solid, u, movement);
                region.Geometry = new List<string> { SheetMetalBending.Snapshot(solid) };
            }
            // Bend lines and formed features under the pushed root move with it, so the rebuilt
            // part stays consistent.
            foreach (var i in Enumerable.Range(0, part.Bends.Count).Where(i => RootBend(i) == moving))
                part.Bends[i].Start = SheetMetalBend.Pack(part.Bends[i].Origin + movement);
            foreach (var feature in part.Forms.Where(f => f.Panel >= 0 && RootBend(f.Panel) == moving))
                feature.Center = SheetMetalBend.Pack(feature.Origin + movement);
            result = Finish(source, part);
            return true;
        }
        /// <summary>
        /// An edge counts as straight if its curve is a Line or if it lies where two non-parallel
        /// planes meet; the cross-product length test rejects parallel planes.
        /// </summary>
        static bool StraightBoxEdge(Edge edge)
        {
            if (edge.Curve3D is Line) return true;
            return edge.PrimaryFace?.Surface is PlaneSurface primary
                && edge.SecondaryFace?.Surface is PlaneSurface secondary
                && (primary.Normal.Normalized ^ secondary.Normal.Normalized).Length > 1e-8;
        }
        /// <summary>
        /// Stretches a flat piece along direction by moving its end faces. The outline is cut into
        /// slabs between successive vertex coordinates across the direction, and each slab must
        /// keep a positive width after the move.
        /// </summary>
        static Solid StretchBoxEnd(Solid solid, GeoVector direction, GeoVector movement)
        {
            var flat = SheetMetalOperations.RecognizeFlat(solid);
            var broad = flat.BaseFace;
            var outline = broad.OutlineEdges;
            if (outline.Any(e => !StraightBoxEdge(e))) throw SheetMetalOperations.Error("SheetBoxResize");
            // transverse lies in the sheet plane, perpendicular to the stretch direction; S and T
            // are coordinates along transverse and direction, measured from the first vertex.
            var transverse = (flat.Extrusion.Normalized ^ direction).Normalized;
            var origin = broad.Vertices[0].Position;
            var edges = outline.Select(e => (a: e.Vertex1.Position, b: e.Vertex2.Position)).ToArray();
            double S(GeoPoint p) => (p - origin) * transverse;
            double T(GeoPoint p) => (p - origin) * direction;
            // Level gives an edge's T at a given S by linear interpolation; it is only called for
            // edges that span that S, so the divisor is not zero.
            double Level((GeoPoint a, GeoPoint b) e, double level) =>
                T(e.a) + (T(e.b) - T(e.a)) * (level - S(e.a)) / (S(e.b) - S(e.a));
            Face Outside(Edge e) => e.PrimaryFace == broad ? e.SecondaryFace : e.PrimaryFace;
            var levels = new List<double>();
            // levels holds the sorted distinct S values of all outline vertices, with values
            // closer than 1e-7 merged.
            foreach (var value in edges.SelectMany(e => new[] { S(e.a), S(e.b) }).OrderBy(v => v))
                if (levels.Count == 0 || value - levels.Last() > 1e-7) levels.Add(value);
            double delta = movement * direction;
            for (int i = 0; i + 1 < levels.Count; i++)
            {
                double y = (levels[i] + levels[i + 1]) / 2;
                var hit = edges.Where(e => y > Math.Min(S(e.a), S(e.b)) && y < Math.Max(S(e.a), S(e.b))).ToArray();
                // Within each slab exactly two outline edges must cross its middle, i.e. the
                // outline is one band across this direction.
                if (hit.Length != 2) throw SheetMetalOperations.Error("SheetBoxResize");
                if (Level(hit[0], y) > Level(hit[1], y)) Array.Reverse(hit);
                // Example: if the band is 10 wide along direction at a slab end and delta is -10,
                // the width becomes 0, which is not above 1e-6, so the shrink is refused.
                if (new[] { levels[i], levels[i + 1] }.Any(level => Level(hit[1], level) - Level(hit[0], level) + delta <= 1e-6))
                    throw SheetMetalOperations.Error("SheetBoxResize");
            }
            // The end faces are the side faces around the base face that are planar and face along
            // direction.
            var end = outline.Select(Outside).Where(f => f != null && f.Surface is PlaneSurface plane
                && plane.Normal.Normalized * direction > 1e-7).Distinct().ToArray();
            if (end.Length == 0) throw SheetMetalOperations.Error("SheetBoxResize");
            var result = MoveFlat(solid, end, movement);
            SheetMetalOperations.ValidateSolid(result);
            // The stretched piece must still be valid and keep the same number of holes in its
            // base face.
            if (SheetMetalOperations.RecognizeFlat(result).BaseFace.HoleCount != broad.HoleCount)
                throw SheetMetalOperations.Error("SheetBoxResize");
            return result;
        }
        /// <summary>折曲げ状態の板金部品か</summary>
        public static bool IsFolded(Shell shell) =>
            shell?.Owner is Solid solid && SheetMetalPart.Read(solid)?.State == "Folded";
        /// <summary>面編集の対象か</summary>
        public static bool IsEditable(Shell shell)
        {
            var solid = shell?.Owner as Solid;
            var part = solid == null ? null : SheetMetalPart.Read(solid);
            return part != null && part.Bends.Count > 0 && (part.State == "Folded" || part.State == "Unfolded" || part.State == "Partial");
        }
        /// <summary>
        /// Reads the part data for a solid, folds in any changes made to the solid since the last
        /// stored geometry, and rebuilds the developed regions. Callers then edit region geometry
        /// and pass the part to Finish.
        /// </summary>
        static SheetMetalPart Prepare(Solid source)
        {
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.State != "Folded" && part.State != "Unfolded" && part.State != "Partial")
                throw SheetMetalOperations.Error("SheetEditFace");
            // A solid that differs from the last stored geometry is taken over as a flat edit when
            // unfolded, otherwise as a folded edit.
            if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            {
                if (part.State == "Unfolded") SheetMetalDevelopedEditing.AcceptFlat(part, source);
                else SheetMetalDevelopedEditing.AcceptFolded(part, source);
            }
            part.DevelopedRegions = SheetMetalDevelopedEditing.Regions(part);
            part.FlatCuts.Clear();
            part.Version = 3;
            return part;
        }
        /// <summary>
        /// Maps a region's developed geometry to where it currently lies: identity when unfolded or
        /// for the base region, the bend's parent transform for a curved band, and the panel
        /// transform for a flat panel.
        /// </summary>
        static ModOp Placement(SheetMetalPart part,SheetMetalRegion region) =>
            part.State == "Unfolded" || region.Bend < 0 ? ModOp.Identity :
            (region.Curved ? SheetMetalBending.ParentTransform(part, region.Bend)
                : SheetMetalBending.PanelTransform(part, region.Bend));
        static bool Overlap(Face a, Face b)
        {
            if (!(a.Surface is PlaneSurface pa) || !(b.Surface is PlaneSurface pb) ||
                pa.Normal.Normalized * pb.Normal.Normalized < 0.999999 || !b.Surface.SameGeometry(b.Domain, a.Surface, a.Domain, 1e-6, out var op)) return false;
            // Two faces overlap when they are planar, face the same way, lie on the same surface
            // within 1e-6, and their areas share more than 1e-8 of area once mapped into one
            // parameter space.
            return Shapes.CompoundShape.Intersection(new(a.Area), new(b.Area.GetModified(op)), 1e-7).Area > 1e-8;
        }
        /// <summary>
        /// Finds the regions whose placed geometry has a face overlapping the selected face; it
        /// throws unless exactly one is found, except for a side face that spans one bend's panel
        /// and band.
        /// </summary>
        static List<SheetMetalRegion> LocateRegions(SheetMetalPart part, Face selected)
        {
            var locations = new List<SheetMetalRegion>();
            foreach (var region in part.DevelopedRegions)
            {
                foreach (var text in region.Geometry)
                {
                    var solid = SheetMetalBending.Read(text);
                    // In a folded part, a curved band is stored flat, so it is bent with FoldBand
                    // before being placed and compared.
                    if (region.Curved && part.State != "Unfolded" && !part.IsFlatBend(region.Bend))
                        solid = SheetMetalDevelopedEditing.FoldBand(solid, part.Bends[region.Bend]);
                    solid.Modify(Placement(part,region));
                    // One overlapping piece is enough to record a region, so the remaining pieces
                    // of that region are skipped.
                    if (!solid.Shells[0].Faces.Any(f => Overlap(selected, f))) continue;
                    locations.Add(region);
                    break;
                }
            }
            // A face perpendicular to a single bend's axis can cover both its flat panel and
            // curved band; then every region of that bend is returned, and any base region hit is
            // dropped.
            if(locations.Count>1 && selected.Surface is PlaneSurface selectedPlane)
            {
                int[] bends = locations.Where(r => r.Bend >= 0).Select(r => r.Bend).Distinct().ToArray();
                if(bends.Length==1)
                {
                    var panel = locations.FirstOrDefault(r => r.Bend == bends[0] && !r.Curved);
                    if(panel != null && Math.Abs(selectedPlane.Normal.Normalized *
                        (Placement(part,panel)*part.Bends[panel.Bend].Axis).Normalized) > 0.999999)
                        return locations.Where(r => r.Bend == panel.Bend).ToList();
                }
            }
            if (locations.Count != 1) throw SheetMetalOperations.Error("SheetEditFace");
            return locations;
        }
        static SheetMetalRegion Locate(SheetMetalPart part,Face selected)
        {
            var regions=LocateRegions(part,selected);
            // When a face spans a panel and its band, the single flat panel among them is used.
            return regions.Count == 1 ? regions[0] : regions.Single(r=>!r.Curved);
        }
        /// <summary>
        /// Refreshes extents, rebuilds the solid and stores it with the part data; in an unfolded
        /// part the result is the clamped build with region edges added.
        /// </summary>
        static Solid Finish(Solid source,SheetMetalPart part)
        {
            SheetMetalDevelopedEditing.UpdateExtents(part);
            var developed = SheetMetalBending.Build(part, false);
            var clamped = SheetMetalBending.Build(part, true);
            if (part.State == "Unfolded") developed = SheetMetalDevelopedEditing.WithRegionEdges(clamped, part);
            SheetMetalBending.Store(developed, source, part, part.State == "Unfolded");
            return developed;
        }
        /// <summary>
        /// Moves faces of a flat piece with a parametric shell edit and returns a modified clone;
        /// the thickness must stay within 1e-6 of the original.
        /// </summary>
        static Solid MoveFlat(Solid solid,IEnumerable<Face> faces,GeoVector vector)
        {
            var shell = new Parametric(solid.Shells[0]);
            shell.MoveFaces(faces.ToDictionary(f => f, _ => vector), vector, false);
            if (!shell.Apply() || shell.Result() == null) throw SheetMetalOperations.Error("SheetEditFace");
            var result = (Solid)solid.Clone();
            result.SetShell(shell.Result());
            var before = SheetMetalOperations.RecognizeFlat(solid);
            var after = SheetMetalOperations.RecognizeFlat(result);
            if (Math.Abs(before.Thickness - after.Thickness) > 1e-6) throw SheetMetalOperations.Error("SheetEditThickness");
            return result;
        }
        /// <summary>板厚平面または選択板厚平面の外向き法線へ平行移動</summary>
        public static Solid Move(Solid source, IReadOnlyList<Face> faces, GeoVector movement,
            bool offset = false, double distance = 0)
        {
            // Unless offsetting, the box resize is tried first; only if it declines do the general
            // face moves below run.
            var part = Prepare(source);
            if (!offset && TryResizeBox(source, part, faces, movement, out var boxResult)) return boxResult;
            // Axial moves are keyed by bend, band or panel, and which end of the axis the face
            // faces, so both ends of one bend can move independently.
            var collected = new Dictionary<(int Bend, bool Curved, bool Positive), double>();
            var unclampedBoundary = new List<(SheetMetalRegion region, Face face, GeoVector move)>();
            foreach (var face in faces)
            {
                if (!(face.Surface is PlaneSurface plane)) throw SheetMetalOperations.Error("SheetEditFace");
                // With offset, each face moves distance along its own plane normal instead of
                // sharing movement.
                var requested = offset ? distance * plane.Normal.Normalized : movement;
                foreach (var location in LocateRegions(part, face))
                {
                    var transform = Placement(part, location);
                    if (location.Bend >= 0)
                    {
                        var bend = part.Bends[location.Bend];
                        var axis = (transform * bend.Axis).Normalized;
                        // A face perpendicular to the bend axis that moves purely along that axis
                        // is recorded as an axial move; it then moves the region's end face as a
                        // whole.
                        if (Math.Abs(plane.Normal.Normalized * axis) > 0.999999 &&
                            (requested - requested * axis * axis).Length < 1e-6)
                        {
                            bool positive = plane.Normal.Normalized * axis > 0;
                            var key = (location.Bend, location.Curved, positive);
                            double value = requested * axis;
                            // Two selected faces at the same end of the same region must ask for
                            // the same distance along the axis.
                            if (collected.TryGetValue(key, out var previous) && Math.Abs(previous - value) > 1e-6)
                                throw SheetMetalOperations.Error("SheetEditFace");
                            collected[key] = value;
                            continue;
                        }
                    }
                    // Other faces on a bent band of a folded part cannot be moved.
                    if (location.Curved && part.State != "Unfolded" && !part.IsFlatBend(location.Bend))
                        throw SheetMetalOperations.Error("SheetEditFace");
                    unclampedBoundary.Add((location, face, requested));
                }
            }
            foreach (var axial in collected)
            {
                var bend = part.Bends[axial.Key.Bend];
                var axis = bend.Axis.Normalized;
                foreach (var region in part.DevelopedRegions.Where(r => r.Bend == axial.Key.Bend && r.Curved == axial.Key.Curved))
                {
                    var parts = region.Geometry.Select(SheetMetalBending.Read).ToArray();
                    // limit is the outermost vertex coordinate along the axis over all pieces of
                    // the region, so only faces at the region's true end are moved.
                    double limit = axial.Key.Positive ? parts.Max(s => s.Shells[0].Vertices.Max(v => (v.Position - bend.Origin) * axis))
                        : parts.Min(s => s.Shells[0].Vertices.Min(v => (v.Position - bend.Origin) * axis));
                    var updated = new List<string>();
                    foreach (var piece in parts)
                    {
                        var targets = piece.Shells[0].Faces.Where(f => f.Surface is PlaneSurface plane &&
                            plane.Normal.Normalized * axis * (axial.Key.Positive ? 1 : -1) > 0.999999 &&
                            Math.Abs((plane.Location - bend.Origin) * axis - limit) < 1e-6).ToArray();
                        // Example: a value of 2 at the positive end moves each piece's end face 2
                        // along +axis, lengthening the region by 2; pieces without such a face are
                        // kept as they are.
                        updated.Add(SheetMetalBending.Snapshot(targets.Length == 0 ? piece : MoveFlat(piece, targets, axial.Value * axis)));
                    }
                    region.Geometry = updated;
                }
            }
            // The remaining faces are matched to faces of their region by placing a copy of each
            // stored face, and the movement is mapped back into developed coordinates with the
            // inverse placement.
            foreach (var group in unclampedBoundary.GroupBy(x => x.region))
            {
                var region = group.Key;
                var transform = Placement(part, region);
                var inverse = transform.GetInverse();
                var updated = new List<string>();
                foreach (var text in region.Geometry)
                {
                    var solid = SheetMetalBending.Read(text);
                    var targets = new Dictionary<Face, GeoVector>();
                    foreach (var item in group)
                        foreach (var original in solid.Shells[0].Faces)
                        {
                            var transformed = (Face)original.Clone();
                            transformed.Modify(transform);
                            if (Overlap(item.face, transformed)) targets[original] = inverse * item.move;
                        }
                    if (targets.Count > 0)
                    {
                        var before = SheetMetalOperations.RecognizeFlat(solid);
                        // A move with any component along the sheet's extrusion direction would
                        // change the thickness and is refused.
                        if (targets.Any(pair => Math.Abs(pair.Value * before.Extrusion.Normalized) > 1e-6))
                            throw SheetMetalOperations.Error("SheetEditThickness");
                        var shell = new Parametric(solid.Shells[0]);
                        // All targets of a piece are passed to MoveFaces together, with the first
                        // target's vector as the second argument.
                        shell.MoveFaces(targets, targets.First().Value, false);
                        if (!shell.Apply() || shell.Result() == null) throw SheetMetalOperations.Error("SheetEditFace");
                        solid.SetShell(shell.Result());
                        SheetMetalOperations.RecognizeFlat(solid);
                    }
                    updated.Add(SheetMetalBending.Snapshot(solid));
                }
                region.Geometry = updated;
            }
            return Finish(source, part);
        }
        /// <summary>各曲げ線に垂直な平面を同一方向・指定角度回転</summary>
        public static Solid Taper(Solid source, Dictionary<Face, ModOp> rotations, Axis axis)
        {
            var part = Prepare(source);
            var located = rotations.Select(pair => (Locate(part, pair.Key), pair.Key, pair.Value)).ToArray();
            // Only flat panels, the base or bands of flat bends can be rotated in a folded part,
            // since the rotation is applied to the stored flat geometry.
            if (part.State != "Unfolded" && located.Any(r => r.Item1.Curved && !part.IsFlatBend(r.Item1.Bend)))
                throw SheetMetalOperations.Error("SheetEditFace");
            foreach (var group in located.GroupBy(x => x.Item1))
            {
                var region = group.Key; var transform = Placement(part, region);
                var inverse = transform.GetInverse();
                var updated = new List<string>();
                foreach (var text in region.Geometry)
                {
                    var solid = SheetMetalBending.Read(text);
                    var targets = new Dictionary<Face, ModOp>();
                    foreach (var item in group)
                        foreach (var original in solid.Shells[0].Faces)
                        {
                            var transformed = (Face)original.Clone();
                            transformed.Modify(transform);
                            // The rotation is conjugated by the placement so that it acts on the
                            // stored geometry in developed coordinates.
                            if (Overlap(item.Item2, transformed)) targets[original] = inverse * item.Item3 * transform;
                        }
                    if (targets.Count > 0)
                    {
                        double before = SheetMetalOperations.RecognizeFlat(solid).Thickness;
                        var shell = new Parametric(solid.Shells[0]);
                        // The rotation axis is also mapped into developed coordinates before the
                        // faces are rotated.
                        shell.RotateFaces(targets, new Axis(inverse * axis.Location, inverse * axis.Direction));
                        if (!shell.Apply() || shell.Result() == null) throw SheetMetalOperations.Error("SheetEditFace");
                        solid.SetShell(shell.Result());
                        // The rotation must not change the sheet thickness by more than 1e-6.
                        if (Math.Abs(SheetMetalOperations.RecognizeFlat(solid).Thickness - before) > 1e-6)
                            throw SheetMetalOperations.Error("SheetEditThickness");
                    }
                    updated.Add(SheetMetalBending.Snapshot(solid));
                }
                region.Geometry = updated;
            }
            // As in Move, the edited regions are rebuilt into the returned solid by Finish.
            return Finish(source, part);
        }
    }
}
