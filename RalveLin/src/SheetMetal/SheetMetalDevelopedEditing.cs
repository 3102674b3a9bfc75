/*
 * Keeps a sheet-metal part's developed (flat) layout as a list of regions and converts between
 * that list and edited solids. The list holds a rest region plus a curved band and a moving panel
 * per bend, each stored as serialized prism solids. All geometry is reduced to 2D areas in one
 * reference plane from PlaneOf, combined with toleranced boolean helpers, and turned back into
 * prisms of the rule thickness by Solids. Regions derives the first split from the parametric
 * bends; AcceptFlat and AcceptFolded map an edited flat or folded solid back onto it, while
 * EditParameters, RecessPanel and AppendFlange reshape it. Build and WithRegionEdges regenerate
 * solids from the regions, and UseParametricRegions writes the panels back into parametric
 * geometry and sets Version back to 2.
 */
using ACadSharp;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System.Text.Json;

namespace RalveLin.SheetMetal
{
    public static class SheetMetalDevelopedEditing
    {
        /// <summary>
        /// Key under which WithRegionEdges tags each face of the developed solid with "bend:curved"
        /// or "bend:flat"; bend -1 stands for the rest region.
        /// </summary>
        internal const string RegionFaceMarker = "CyneVia.SheetMetal.DevelopedRegion";
        /// <summary>
        /// Face user-data key holding an integer side sign, read by IsBendCenter.
        /// </summary>
        internal const string BendCenterSideMarker = "CyneVia.SheetMetal.BendCenterSide";
        /// <summary>
        /// Tolerance for the boolean operations, surface comparisons and most area checks; several
        /// checks use 1e-6 or 1e-8 instead.
        /// </summary>
        const double Epsilon = 1e-7;
        /// <summary>
        /// True only when both faces of the edge carry the marker as nonzero integers of opposite
        /// sign, such as 1 and -1. Missing data, a missing face, 0 and 0, or 2 and 2 all give
        /// false.
        /// </summary>
        internal static bool IsBendCenter(Edge edge) =>
            edge.PrimaryFace?.UserData.GetData(BendCenterSideMarker) is int first &&
            first != 0 &&
            edge.SecondaryFace?.UserData.GetData(BendCenterSideMarker) is int second &&
            first == -second;
        static CompoundShape Empty() => new();
        /// <summary>
        /// Intersection that also rejects unclean results: dead-end border pieces are stripped from
        /// cloned shapes, and if stripping changes any shape's area by more than Epsilon, a
        /// SheetEditRegion error is thrown.
        /// </summary>
        static CompoundShape Intersection(CompoundShape a, CompoundShape b)
        {
            CompoundShape result = CompoundShape.Intersection(a, b, Epsilon);
            // ReduceDeadEnd below edits borders in place, so it works on these clones rather than
            // on the shapes returned by the library call.
            CompoundShape clean = new(result.SimpleShapes.Select(s => s.Clone()).ToArray());
            foreach (var shape in clean.SimpleShapes)
            {
                double area = shape.Area;
                shape.Outline.ReduceDeadEnd(Epsilon);
                foreach (var hole in shape.Holes) hole.ReduceDeadEnd(Epsilon);
                if (Math.Abs(shape.Area - area) > Epsilon) throw SheetMetalOperations.Error("SheetEditRegion");
            }
            return clean;
        }
        static CompoundShape Difference(CompoundShape a, CompoundShape b) => CompoundShape.Difference(a, b, Epsilon);
        /// <summary>
        /// With an empty left operand the same instance b is returned, not a copy. This makes folds
        /// that start from Empty() skip one boolean call.
        /// </summary>
        static CompoundShape Union(CompoundShape a, CompoundShape b) => a.SimpleShapes.Length == 0 ? b : CompoundShape.Union(a, b, Epsilon);
        /// <summary>
        /// Reference plane for every 2D area. Without bends it is the base face of the recognized
        /// flat sheet, with its normal opposite the extrusion. Its x direction is the global X
        /// axis, or Y when |n·X| ≥ .9, projected into the plane. With bends it is spanned by the
        /// first bend's origin, U and N×U.
        /// </summary>
        static PlaneSurface PlaneOf(SheetMetalPart part)
        {
            if (part.Bends.Count == 0)
            {
                FlatSheetInfo flat = SheetMetalOperations.RecognizeFlat(SheetMetalBending.Read(part.BaseGeometry), null);
                GeoVector n = -flat.Extrusion.Normalized;
                GeoVector x = Math.Abs(n * GeoVector.XAxis) < .9 ? GeoVector.XAxis : GeoVector.YAxis;
                // Removes x's component along n so x lies in the plane; for n=(0,0,1) and
                // x=(1,0,0), x stays (1,0,0).
                x = (x - x * n * n).Normalized;
                return new(new Plane(((PlaneSurface)flat.BaseFace.Surface).Location, x, n ^ x));
            }
            SheetMetalBend b = part.Bends[0];
            return new(new Plane(b.Origin, b.U, b.N ^ b.U));
        }
        /// <summary>
        /// Outline, in plane coordinates, of a flat sheet solid. One of its planar faces must
        /// coincide with the plane, and RecognizeFlat then supplies the base face and the
        /// extrusion. The extrusion must be the thickness against the plane normal: for thickness 2
        /// and normal (0,0,1) it must be (0,0,-2). Otherwise extrusion + t·n̂ is longer than 1e-6
        /// and SheetEditThickness is thrown.
        /// </summary>
        static CompoundShape Area(Solid solid, PlaneSurface plane, double thickness)
        {
            Face face = solid.Shells[0].Faces.FirstOrDefault(f =>
                f.Surface is PlaneSurface && f.Surface.SameGeometry(f.Domain, plane, f.Domain, Epsilon, out _)) ??
                throw SheetMetalOperations.Error("SheetEditThickness");
            FlatSheetInfo flat = SheetMetalOperations.RecognizeFlat(solid, face);
            face = flat.BaseFace;
            GeoVector extrusion = flat.Extrusion;
            double magnitude = thickness;
            GeoVector direction = plane.Normal; direction = extrusion + magnitude * direction.Normalized;
            if (direction.Length > 1e-6) throw SheetMetalOperations.Error("SheetEditThickness");
            // map carries the base face's parameter space into the plane's, so the returned area
            // is in the plane's u and v.
            face.Surface.SameGeometry(face.Domain, plane, face.Domain, Epsilon, out ModOp2D map);
            return new(face.Area.GetModified(map));
        }
        /// <summary>
        /// Union of the areas of every prism stored for a region; an empty Geometry list gives an
        /// empty shape.
        /// </summary>
        static CompoundShape RegionArea(SheetMetalRegion region, PlaneSurface plane, double t) =>
            region.Geometry.Aggregate(Empty(), (shape, json) => Union(shape, Area(SheetMetalBending.Read(json), plane, t)));
        /// <summary>
        /// Inverse of Area. Each simple shape larger than 1e-8 has its line-like borders
        /// straightened, is extruded from the plane by t against the normal, and is snapshotted as
        /// a serialized solid. Slivers are dropped, so the list can be shorter than the shape
        /// count, or empty.
        /// </summary>
        static List<string> Solids(CompoundShape shape, PlaneSurface plane, double t) =>
            shape.SimpleShapes.Where(s => s.Area > 1e-8).Select(s =>
            SheetMetalBending.Snapshot((Solid)Make3D.MakePrism(Face.MakeFace(plane.Clone(), LinearMaterialEdges(s)), -t * plane.Normal.Normalized, null, false)!)).ToList();

        /// <summary>
        /// Returns the stored regions when there are any; otherwise derives them from the
        /// parametric bends without storing them. For each bend in BendOrder, the band is a box
        /// starting at the origin, Allowance long along U and one bend thickness below N. It spans
        /// the axis minus the start and end insets: miter insets clamped at 0 with AutoMiter, trims
        /// otherwise. The panel is the bend's moving panel. Both are clipped to the whole flat
        /// area.
        /// </summary>
        internal static List<SheetMetalRegion> Regions(SheetMetalPart part, Solid? wholeFlat = null)
        {
            if (part.DevelopedRegions != null) return part.DevelopedRegions;
            PlaneSurface plane = PlaneOf(part); double t = part.Rules.Thickness;
            CompoundShape whole = Area(wholeFlat ?? SheetMetalBending.BuildMaterial(part, true), plane, t);
            List<SheetMetalRegion> regions = new();
            void Add(int index, bool curved, Solid flat)
            {
                CompoundShape area = Intersection(Area(flat, plane, t), whole);
                regions.Add(new(){ Bend = index, Curved = curved, Geometry = Solids(area, plane, t) });
            }
            foreach (int index in SheetMetalBending.BendOrder(part))
            {
                var b = part.Bends[index];
                double startInset = b.AutoMiter ? Math.Max(0, b.MiterStartInset) : b.TrimStart;
                double endInset = b.AutoMiter ? Math.Max(0, b.MiterEndInset) : b.TrimEnd;
                GeoVector mainAxis = b.Axis.Normalized;
                // For an axis length of 100, start inset 5 and end inset 3, the box is 92 long and
                // begins 5 along the axis.
                Add(index, true, Make3D.MakeBox(b.Origin + startInset * mainAxis - b.Thickness * b.N, b.Allowance * b.U, (b.Axis.Length - startInset - endInset) * mainAxis, b.Thickness * b.N));
                Add(index, false, b.MovingPanel());
            }
            CompoundShape assigned = Empty();
            foreach (var region in regions)
            {
                CompoundShape area = RegionArea(region, plane, t);
                // Checked in list order: a region may not overlap the union of the earlier ones by
                // more than 1e-6.
                if (Intersection(assigned, area).Area > 1e-6) throw SheetMetalOperations.Error("SheetEditRegion");
                assigned = Union(assigned, area);
            }
            // No region may reach outside the whole flat area; whatever area is left unassigned
            // becomes the rest region.
            if (Difference(assigned, whole).Area > 1e-6) throw SheetMetalOperations.Error("SheetEditRegion");
            CompoundShape rest = Difference(whole, assigned);
            // The rest region, with Bend -1 and Curved false, is inserted first, ahead of all bend
            // regions.
            regions.Insert(0, new(){ Bend = -1, Geometry = Solids(rest, plane, t) }); return regions;
        }
        /// <summary>
        /// Wraps a flat band solid around the bend cylinder. The band face lying in the plane
        /// through Origin spanned by U and the axis is read in that plane's u and v. U is then
        /// divided by the neutral-fiber radius R + K·t, so length becomes angle: R=2, K=0.5, t=2
        /// give 3, and a band 4.712 long spans 1.571 rad (90°). The same 2D shape is placed on the
        /// inner cylinder of radius R and the outer one of radius R+t, both about Origin + R·N.
        /// First throws if no band face lies in that plane.
        /// </summary>
        internal static Solid FoldBand(Solid flat, SheetMetalBend bend)
        {
            PlaneSurface start = new(new Plane(bend.Origin, bend.U, bend.Axis.Normalized));
            Face target = flat.Shells[0].Faces.First(f => f.Surface is PlaneSurface && f.Surface.SameGeometry(f.Domain, start, f.Domain, Epsilon, out _));
            target.Surface.SameGeometry(target.Domain, start, target.Domain, Epsilon, out ModOp2D flatMap);
            SimpleShape face = target.Area.GetModified(flatMap).GetModified(ModOp2D.Scale(1 / (bend.Radius + bend.KFactor * bend.Thickness), 1));
            GeoPoint center = bend.Origin + bend.Radius * bend.N;
            CylindricalSurface cylinder = new(center, -bend.Radius * bend.N, bend.Radius * bend.U, bend.Axis.Normalized);
            double outer = bend.Radius + bend.Thickness;
            CylindricalSurface outside = new(center, -outer * bend.N, outer * bend.U, bend.Axis.Normalized);
            Face cylindrical = Face.MakeFace(cylinder, face), outsideFace = Face.MakeFace(outside, face.Clone());
            List<Face> faces = new() { cylindrical, outsideFace };
            // Edges are paired by position, relying on both faces, built from the same 2D shape,
            // listing their edges in matching order.
            Edge[] first = cylindrical.AllEdges.ToArray(), second = outsideFace.AllEdges.ToArray();
            for (int i = 0; i < first.Length; i++)
            {
                ICurve a = first[i].Curve3D.Clone(), b = second[i].Curve3D.Clone();
                if (Curves.GetCommonPlane(a, b, out Plane p))
                {
                    // a, then end, then the reversed b, then start2 form one closed loop for the
                    // planar side face.
                    Line end = Line.TwoPoints(a.EndPoint, b.EndPoint), start2 = Line.TwoPoints(b.StartPoint, a.StartPoint);
                    b.Reverse();
                    faces.Add(Face.MakeFace(new PlaneSurface(p), new ICurve[] { a, end, b, start2 }));
                }
                else faces.Add(Face.MakeFace(new RuledSurface(a, b), new BoundingRect(0, 0, 1, 1)));
            }
            // Sewing must give exactly one shell with no open edges, or SheetEditRegion is thrown.
            var shells = Make3D.SewFaces(faces.ToArray(), 1e-6, true);
            if (shells == null || shells.Length != 1 || shells[0].OpenEdges.Length != 0) throw SheetMetalOperations.Error("SheetEditRegion");
            shells[0].AssertOutwardOrientation();
            Solid solid = Solid.Construct(); solid.SetShell(shells[0]); SheetMetalOperations.ValidateSolid(solid); return solid;
        }
        /// <summary>
        /// Assembles the part solid from DevelopedRegions, which must be set. In flat mode every
        /// piece stays as stored. Folded, bands are wrapped by FoldBand unless the bend is flat and
        /// then placed by ParentTransform, panels are placed by PanelTransform, and the rest region
        /// stays put. No regions or geometry at all gives Disconnected.
        /// </summary>
        internal static Solid Build(SheetMetalPart part, bool flat)
        {
            List<Solid> pieces = new();
            foreach (var region in part.DevelopedRegions!)
                foreach (string geometry in region.Geometry)
                {
                    Solid piece = SheetMetalBending.Read(geometry);
                    if (!flat && region.Bend >= 0)
                        if (region.Curved)
                        {
                            if (!part.IsFlatBend(region.Bend)) piece = FoldBand(piece, part.Bends[region.Bend]);
                            piece.Modify(SheetMetalBending.ParentTransform(part, region.Bend));
                        }
                        else piece.Modify(SheetMetalBending.PanelTransform(part, region.Bend));
                    pieces.Add(piece);
                }
            if (pieces.Count == 0) throw SheetMetalOperations.Error("Disconnected");
            Solid united = pieces[0]; pieces.RemoveAt(0);
            // Greedy merge: each pass unites the first remaining piece that can be united with the
            // growing solid. When a whole pass merges nothing, the pieces are not connected.
            while (pieces.Count > 0)
            {
                bool merged = false;
                for (int i = 0; i < pieces.Count; i++)
                {
                    // Pieces that only touch must unite to the sum of their volumes. The tolerance
                    // is max(1e-5, sum·1e-7): 1e-5 for a sum of 50, 1e-4 for a sum of 1000. A
                    // larger loss means the pieces overlap, reported as FlangeConflict.
                    double expected = united.Volume(0) + pieces[i].Volume(0);
                    Solid? next = Solid.Unite(united, pieces[i]);
                    if (next != null)
                    {
                        if (Math.Abs(next.Volume(0) - expected) > Math.Max(1e-5, expected * Epsilon))
                            throw SheetMetalOperations.Error("FlangeConflict");
                        united = next;
                        // The break restarts the scan from the first remaining piece against the
                        // enlarged solid, so the stored order of pieces does not matter as long as
                        // they connect.
                        pieces.RemoveAt(i); merged = true; break;
                    }
                }
                if (!merged) throw SheetMetalOperations.Error("Disconnected");
            }
            if (flat)
            {
                // Only in flat mode are neighbouring planar faces combined, which removes the
                // seams between regions.
                united.Shells[0].CombineConnectedFaces(f => f.Surface is PlaneSurface);
            }
            SheetMetalOperations.ValidateSolid(united); return united;
        }
        /// <summary>
        /// Finds the map from the owner face's u,v to the exterior face's u,v. An exact
        /// SameGeometry match is used first. Otherwise both surfaces must be planes with normals
        /// passing SameDirection, and all four corners of the owner's domain must lie within
        /// Epsilon of the target plane. The map is then fitted from the images of (0,0), (1,0) and
        /// (0,1). Returns false when the faces are not coplanar.
        /// </summary>
        static bool MaterialFaceMap(Face owner, Face exterior, out ModOp2D map)
        {
            if (owner.Surface.SameGeometry(owner.Domain, exterior.Surface, exterior.Domain, Epsilon, out map))
            { return true; }
            if (owner.Surface is not PlaneSurface source || exterior.Surface is not PlaneSurface target ||
                !Precision.SameDirection(source.Normal, target.Normal, false)) return false;
            BoundingRect domain = owner.Domain;
            foreach (double u in new[] { domain.Left, domain.Right }) foreach (double v in new[] { domain.Bottom, domain.Top })
                if (Math.Abs(target.Plane.Distance(source.PointAt(new GeoPoint2D(u, v)))) > Epsilon) return false;
            GeoPoint2D[] from = { GeoPoint2D.Origin, new(1, 0), new(0, 1) };
            map = ModOp2D.Fit(from, from.Select(p => target.PositionOf(source.PointAt(p))).ToArray(), true); return true;
        }
        /// <summary>
        /// A face whose surface has a plane as its canonical form, but is not a PlaneSurface, is
        /// rebuilt on that plane from clones of its outline and hole edges, so MaterialFaceMap can
        /// match it. Other faces come back unchanged; a failed rebuild throws SheetEditRegion.
        /// </summary>
        static Face PlanarMaterialFace(Face face)
        {
            if (face.Surface is PlaneSurface plane)
            { return face; }
            if (face.Surface.GetCanonicalForm(Epsilon, face.Domain) is not PlaneSurface canonical)
            { return face; }
            List<ICurve[]> loops = new() { face.OutlineEdges.Select(e => e.Curve3D.Clone()).ToArray() };
            for (int i = 0; i < face.HoleCount; i++) loops.Add(face.HoleEdges(i).Select(e => e.Curve3D.Clone()).ToArray());
            return Face.FromEdges(canonical, loops.ToArray()) ?? throw SheetMetalOperations.Error("SheetEditRegion");
        }
        /// <summary>
        /// Copy of a shape in which every flattened border piece that is really straight becomes a
        /// Line2D between the piece's own end points. A piece qualifies if its source is a Line2D,
        /// or a B-spline with finite positive weights and a chord longer than Epsilon. Every pole
        /// must lie within Epsilon of the chord, in non-decreasing order along it. Poles
        /// (0,0),(1,0),(3,0) qualify; (0,0),(2,0),(1,0) do not, because parameter 1 falls below 2 −
        /// Epsilon.
        /// </summary>
        static SimpleShape LinearMaterialEdges(SimpleShape shape)
        {
            Border Normalize(Border border)
            {
                Path2D path = border.AsPath();
                path.Flatten();
                return new(path.SubCurves.Select(curve =>
                {
                    ICurve2D source = curve;
                    // A trimmed piece is judged by the curve it was cut from; an interval reaching
                    // outside its source's range keeps the piece as it is.
                    while (source is Curve2DInterval interval)
                    {
                        if (!interval.IsWithinSourceInterval) return curve;
                        source = interval.OriginalCurve;
                    }
                    GeoPoint2D[]? poles;
                    double[]? weights;
                    switch (source)
                    {
                        case Line2D: return new Line2D(curve.StartPoint, curve.EndPoint);
                        case BSpline2D bspline:
                        {
                            poles = bspline.Poles;
                            weights = bspline.Weights;
                            break;
                        }
                        default:
                        {
                            // Other curve types are converted to a 3D B-spline in the XY plane and
                            // their poles read back as x,y. Anything that does not convert stays
                            // as it is.
                            if (curve.MakeGeoObject(Plane.XYPlane) is not BSpline edge) return curve;
                            poles = edge.Poles.Select(p => new GeoPoint2D(p.x, p.y)).ToArray();
                            weights = edge.Weights;
                            // For converted curves the chord is measured on the piece itself, not
                            // on any untrimmed source.
                            source = curve;
                            break;
                        }
                    }
                    if (weights != null && weights.Any(w => !double.IsFinite(w) || w <= 0)) return curve;
                    GeoVector2D d = source.EndPoint - source.StartPoint; double length = d.Length;
                    if (length <= Epsilon) return curve; d = (1 / length) * d; double previous = double.NegativeInfinity;
                    foreach (GeoPoint2D pole in poles)
                    {
                        double parameter = (pole - source.StartPoint) * d;
                        if (Math.Abs(Geometry.DistPL(pole, source.StartPoint, source.EndPoint)) > Epsilon || parameter < previous - Epsilon) return curve;
                        previous = parameter;
                    }
                    return new Line2D(curve.StartPoint, curve.EndPoint);
                }).ToArray());
            }
            return new(Normalize(shape.Outline), shape.Holes.Select(Normalize).ToArray());
        }
        /// <summary>
        /// Half-plane, approximated by a 2·extent by extent rectangle in plane coordinates. Its
        /// edge runs along V = N×U through Origin + value·U, and it extends extent along +U when
        /// positive, or −U otherwise. With value = Allowance and positive, it covers everything
        /// beyond the band on the panel side.
        /// </summary>
        static CompoundShape Half(PlaneSurface plane, SheetMetalBend b, double value, bool positive, double extent)
        {
            GeoVector n = b.N, u = b.U, v = n ^ u;
            GeoPoint p = b.Origin + value * u;
            GeoPoint[] corners = { p - extent * v, p + extent * v,
                p + extent * v + (positive ? extent : -extent) * u, p - extent * v + (positive ? extent : -extent) * u };
            return new(new SimpleShape(Border.MakePolygon(corners.Select(plane.PositionOf).ToArray())));
        }
        /// <summary>
        /// Clips added to what a region may own. A panel keeps the side at or beyond its bend's
        /// Allowance along U. A band keeps only the strip from 0 to Allowance and returns there.
        /// Panels and the rest region then drop the side beyond each child bend's origin along that
        /// child's U. The rest region's children are the bends whose ParentBend is null.
        /// </summary>
        static CompoundShape Domain(SheetMetalPart part, SheetMetalRegion region, PlaneSurface plane, double extent, CompoundShape added)
        {
            CompoundShape result = added;
            if (region.Bend >= 0)
            {
                var b = part.Bends[region.Bend];
                result = Intersection(result, Half(plane, b, region.Curved ? 0 : b.Allowance, true, extent));
                if (region.Curved) return Intersection(result, Half(plane, b, b.Allowance, false, extent));
            }
            foreach (var child in part.Bends.Where(b => b.ParentBend == (region.Bend >= 0 ? (int?)region.Bend : null)))
                result = Intersection(result, Half(plane, child, 0, false, extent));
            return result;
        }
        /// <summary>
        /// Shapes touch or overlap when their union has fewer pieces than they have apart. If first
        /// has 2 pieces and second touches one of them, the union has 2 &lt; 3, giving true. An
        /// empty first gives false, so a region with no area cannot grow.
        /// </summary>
        static bool Connected(CompoundShape first, SimpleShape second)
        {
            if (first.SimpleShapes.Length == 0) return false;
            return Union(first, new CompoundShape(second)).SimpleShapes.Length < first.SimpleShapes.Length + 1;
        }

        /// <summary>
        /// Spreads an edited flat solid over the regions. Piercings are captured first, and
        /// material of unsuppressed forms is restored before the outline is taken. Each region
        /// keeps its old area clipped to the new outline. New material, meaning the target minus
        /// all old areas, is handed out in rounds: each region takes the pieces of its allowed
        /// domain within the remainder that touch its current area.
        /// </summary>
        internal static void AcceptFlat(SheetMetalPart part, Solid edited)
        {
            PlaneSurface plane = PlaneOf(part);
            double t = part.Rules.Thickness;
            Solid stored = edited;
            SheetMetalFormPiercings.Capture(part, edited, true);
            if (part.Forms.Any(f => !f.Suppressed)) edited = SheetMetalForming.RestoreMaterial(edited, part, true);
            CompoundShape target = Area(edited, plane, t);
            var regions = Regions(part, null);
            CompoundShape[] before = regions.Select(r => RegionArea(r, plane, t)).ToArray();
            CompoundShape fixedCuts = before.Aggregate(Empty(), Union);
            CompoundShape[] after = before.Select(a => Intersection(a, target)).ToArray();
            CompoundShape remaining = Difference(target, fixedCuts);
            // Half-plane size: eight times the edited extent plus 100, so at least 108; an extent
            // of 50 gives 500.
            double domainExtent = Math.Max(edited.GetExtent(0).Size, 1) * 8 + 100;
            // A chain of added pieces is absorbed one link per round, which is why there are up to
            // regions.Count + 1 rounds; rounds stop early once nothing remains or nothing grows.
            for (int n = 0; n <= regions.Count && remaining.Area > Epsilon; n++)
            {
                CompoundShape[] grown = new CompoundShape[regions.Count];
                for (int k = 0; k < regions.Count; k++)
                {
                    CompoundShape domain = Domain(part, regions[k], plane, domainExtent, remaining);
                    grown[k] = new(domain.SimpleShapes.Where(s => s.Area > 1e-8 && Connected(after[k], s)).ToArray());
                }
                // No two regions may claim the same new material; such overlap throws
                // SheetEditRegion.
                for (int a=0; a<grown.Length; a++) for (int b=0; b<a; b++) if (Intersection(grown[a], grown[b]).Area > Epsilon) throw SheetMetalOperations.Error("SheetEditRegion");
                CompoundShape newly = grown.Aggregate(Empty(), Union);
                if (newly.Area < 1e-8) break;
                for (int k = 0; k < after.Length; k++) after[k] = Union(after[k], grown[k]);
                remaining = Difference(remaining, newly);
            }
            // Material that touches no region after the last round cannot be assigned.
            if (remaining.Area > Epsilon) throw SheetMetalOperations.Error("SheetEditRegion");
            for (int i = 0; i < regions.Count; i++) regions[i].Geometry = Solids(after[i], plane, t);
            // Regions now carry the flat outline: FlatCuts is emptied, Version set to 3, and the
            // bend extents are recomputed.
            part.DevelopedRegions = regions; part.FlatCuts.Clear(); part.Version = 3;
            UpdateExtents(part);
            // With active forms, rebuilding the flat must reproduce the solid exactly as it was
            // handed in, or FlatCutsOnly is thrown.
            if (part.Forms.Any(f => !f.Suppressed) && !SameExterior(stored, SheetMetalBending.Build(part, true)))
                throw SheetMetalOperations.Error("FlatCutsOnly");
        }
        /// <summary>
        /// Recomputes bend parameters from region geometry; each bend must have exactly one band
        /// and one panel region, or Single throws. Start and Along come from the band's vertices
        /// projected onto the axis: with the origin at 0, the axis along x and vertices from x=5 to
        /// 95, Start is at 5 and Along is 90. Trims are reset and reliefs cleared. Length is the
        /// largest panel-vertex distance along U beyond the Allowance, and stays as it was if the
        /// panel has no vertices.
        /// </summary>
        internal static void UpdateExtents(SheetMetalPart part)
        {
            if (part.DevelopedRegions == null) return;
            for (int i = 0; i < part.Bends.Count; i++)
            {
                var bend = part.Bends[i];
                var region = part.DevelopedRegions.Single(r => r.Bend == i && r.Curved);
                var points = region.Geometry.SelectMany(json => SheetMetalBending.Read(json).Shells[0].Vertices).Select(v => v.Position).ToArray();
                if (points.Length == 0) throw SheetMetalOperations.Error("Disconnected");
                var axis = bend.Axis.Normalized;
                double min = points.Min(p => (p - bend.Origin) * axis), max = points.Max(p => (p - bend.Origin) * axis);
                bend.Start = SheetMetalBend.Pack(bend.Origin + min * axis); bend.Along = SheetMetalBend.Pack((max - min) * axis);
                bend.TrimStart = bend.TrimEnd = 0; bend.Reliefs.Clear();
                var flange = part.DevelopedRegions.Single(r => r.Bend == i && !r.Curved);
                double[] extents = flange.Geometry.SelectMany(json => SheetMetalBending.Read(json).Shells[0].Vertices).Select(v => (v.Position - bend.Origin) * bend.U - bend.Allowance).ToArray();
                if (extents.Length > 0) bend.Length = extents.Max();
            }
        }
        /// <summary>
        /// Returns to parametric form. Every band must match, within Epsilon both ways, the full
        /// box of its bend over the whole axis with no insets, or SheetEditBendParameters is
        /// thrown. Every panel must be a single solid: the rest region's becomes BaseGeometry, and
        /// a bend panel's becomes that bend's MovingFlatGeometry. Reliefs and AutoMiter are cleared
        /// and Version set to 2.
        /// </summary>
        internal static void UseParametricRegions(SheetMetalPart part)
        {
            if (part?.DevelopedRegions == null) return;
            PlaneSurface plane = PlaneOf(part); double t = part.Rules.Thickness;
            foreach (var curved in part.DevelopedRegions.Where(r => r.Curved))
            {
                SheetMetalBend b = part.Bends[curved.Bend];
                var original = RegionArea(curved, plane, t);
                var exact = Area(Make3D.MakeBox(b.Origin - t * b.N, b.Allowance * b.U, b.Axis, t * b.N), plane, t);
                if (Difference(exact, original).Area > Epsilon || Difference(original, exact).Area > Epsilon) throw SheetMetalOperations.Error("SheetEditBendParameters");
            }
            foreach (var panel in part.DevelopedRegions.Where(r => !r.Curved))
            {
                if (panel.Geometry.Count != 1) throw SheetMetalOperations.Error("SheetEditBendParameters");
                if (panel.Bend < 0) part.BaseGeometry = panel.Geometry[0];
                else part.Bends[panel.Bend].MovingFlatGeometry = panel.Geometry[0];
            }
            foreach (var b in part.Bends) { b.Reliefs.Clear(); b.AutoMiter = false; }
            part.DevelopedRegions = null; part.FlatCuts.Clear(); part.Version = 2;
        }
        /// <summary>
        /// Post-machining hook. It acts only on solids carrying the part data, in Unfolded state,
        /// with bends or forms. Exactly one non-null result is required, and it is replaced in
        /// place by UpdateFlat's output, using materialReference's part data when one is given.
        /// </summary>
        internal static void UpdateAfterMachining(Solid source, Solid[] results, Solid? materialReference = null)
        {
            if (!source.UserData.ContainsData("CyneVia.SheetMetal.Part.v1")) return;
            var part = SheetMetalPart.Read(source);
            if (part.State != "Unfolded" || (part.Bends.Count == 0 && part.Forms.Count == 0)) return;
            if (results == null || results.Length != 1 || results[0] == null) throw SheetMetalOperations.Error("Disconnected");
            results[0] = UpdateFlat(source, results[0], SheetMetalPart.Prepared(materialReference ?? source));
        }
        /// <summary>
        /// Public entry point; throws NotRecognized when the source carries no part data.
        /// </summary>
        public static Solid UpdateFlat(Solid source, Solid edited) =>
            UpdateFlat(source, edited, SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized"));
        static Solid UpdateFlat(Solid source, Solid edited, SheetMetalPart? part)
        {
            if (part == null) throw SheetMetalOperations.Error("NotRecognized");
            if (part.State != "Unfolded") throw SheetMetalOperations.Error("NotUnfolded");
            AcceptFlat(part, edited);
            // Make sure the regenerated 3D/region cache is valid before replacing stored State.
            SheetMetalBending.Build(part, false);
            // With bends, the returned solid is cut along region borders so the regions can be
            // picked; without bends it is a plain clone.
            Solid updated = part.Bends.Count > 0 ? WithRegionEdges(edited, part) : (Solid)edited.Clone();
            SheetMetalBending.Store(updated, source, part, true);
            return updated;
        }
        /// <summary>
        /// Pulls a bend's start back by setback along −U. A strip setback wide and the full axis
        /// long, adjoining the origin on the −U side, is removed from the panel at index, where -1
        /// is the base. The strip must lie inside the panel within 1e-6, and the remainder must be
        /// exactly one solid, or BendAlignmentSpace is thrown. With setback 3 and the origin at
        /// u=0, the strip spans u from −3 to 0 and Start moves to u=−3.
        /// </summary>
        internal static void RecessPanel(SheetMetalPart part, int index, SheetMetalBend bend, double setback)
        {
            Solid panel = SheetMetalBending.PanelGeometry(part, index);
            PlaneSurface plane = new(new Plane(bend.Origin, bend.U, bend.N ^ bend.U));
            var panelArea = Area(panel, plane, bend.Thickness);
            var cutArea = Area(Make3D.MakeBox(bend.Origin - setback * bend.U - bend.Thickness * bend.N, setback * bend.U, bend.Axis, bend.Thickness * bend.N), plane, bend.Thickness);
            if (Difference(cutArea, panelArea).Area > 1e-6) throw SheetMetalOperations.Error("BendAlignmentSpace");
            var remaining = Solids(Difference(panelArea, cutArea), plane, bend.Thickness);
            if (remaining.Count != 1) throw SheetMetalOperations.Error("BendAlignmentSpace");
            // The remainder goes into the developed region when regions exist, otherwise into the
            // parametric base or moving geometry.
            if (part.DevelopedRegions != null) part.DevelopedRegions.Single(r => r.Bend == index && !r.Curved).Geometry = remaining;
            else if (index < 0) part.BaseGeometry = remaining[0];
            else part.Bends[index].MovingFlatGeometry = remaining[0];
            bend.Start = SheetMetalBend.Pack(bend.Origin - setback * bend.U);
        }
        /// <summary>
        /// Changes angle and radius while keeping the union of band and panel fixed. The new band
        /// length is the neutral-fiber arc, angle·π/180·(R + K·t): 90°, R=2, K=0.5 and t=2 give
        /// about 4.712. The union is split at that distance along U, material before it becoming
        /// the band and the rest the panel.
        /// </summary>
        internal static void EditParameters(SheetMetalPart part, int index, double angle, double radius)
        {
            part.DevelopedRegions = Regions(part);
            PlaneSurface plane = PlaneOf(part); double t = part.Rules.Thickness;
            var band = part.DevelopedRegions.Single(r => r.Bend == index && r.Curved);
            var panel = part.DevelopedRegions.Single(r => r.Bend == index && !r.Curved);
            var before = Union(RegionArea(band, plane, t), RegionArea(panel, plane, t));
            var b = part.Bends[index]; double length = angle * Math.PI / 180 * (radius + b.KFactor * t);
            double extent = before.GetExtent().Size * 8 + 100;
            // Every child bend must start at or beyond the new band length along U, or
            // BendEditBand is thrown.
            foreach (var child in part.Bends.Where(c => c.ParentBend == index))
                if (Math.Min((child.Origin - b.Origin) * b.U, (child.Origin + child.Axis - b.Origin) * b.U) < length - 1e-6)
                    throw SheetMetalOperations.Error("BendEditBand");
            var outside = Intersection(before, Half(plane, b, length, false, extent));
            var inside = Difference(before, outside);
            // Both parts must be non-empty and add up to the whole within 1e-6.
            if (outside.Area < Epsilon || inside.Area < Epsilon || Math.Abs(outside.Area + inside.Area - before.Area) > 1e-6)
                throw SheetMetalOperations.Error("BendEditBand");
            b.Angle = angle; b.Radius = radius;
            band.Geometry = Solids(outside, plane, t); panel.Geometry = Solids(inside, plane, t);
            part.FlatCuts.Clear(); part.Version = 3; UpdateExtents(part);
        }
        /// <summary>
        /// Adds a flange on an existing panel, whose region must hold exactly one solid. The bend
        /// is deep-copied through a JSON round trip and its ParentBend cleared. Regions then runs
        /// on a temporary part whose base is that panel solid.
        /// </summary>
        internal static void AppendFlange(SheetMetalPart part, SheetMetalBend bend, int panelIndex)
        {
            var panel = part.DevelopedRegions!.Single(r => r.Bend == panelIndex && !r.Curved);
            if (panel.Geometry.Count != 1) throw SheetMetalOperations.Error("SheetEditRegion");
            int nextIndex = part.Bends.Count;
            var child = JsonSerializer.Deserialize<SheetMetalBend>(JsonSerializer.Serialize(bend))!;
            child.ParentBend = null;
            SheetMetalPart one = new() { Rules = part.Rules, BaseGeometry = panel.Geometry[0] };
            one.Bends.Add(child);
            var regions = Regions(one);
            // The temporary part's rest region becomes the new panel geometry, and its band and
            // panel (Bend 0) are renumbered to the new bend's index and appended.
            panel.Geometry = regions.Single(r => r.Bend == -1).Geometry;
            var children = regions.Where(r => r.Bend == 0).ToList();
            foreach (var axisRegion in children) { axisRegion.Bend = nextIndex; part.DevelopedRegions.Add(axisRegion); }
            // The caller's bend object, not the copy, is added, so its own ParentBend is kept.
            part.Bends.Add(bend); part.FlatCuts.Clear(); part.Version = 3;
        }
        /// <summary>
        /// Maps an edited folded solid back onto the regions. The analysis copy has form material
        /// restored and coplanar faces merged. Bands of bent bends are unwrapped from the faces
        /// lying on their inner and outer cylinders; panels, the rest region and flat bends are
        /// read from faces on the top plane and on the plane below. A region's geometry changes
        /// only where both sides agree.
        /// </summary>
        internal static void AcceptFolded(SheetMetalPart part, Solid edited)
        {
            SheetMetalOperations.ValidateSolid(edited);
            SheetMetalFormPiercings.Capture(part, edited, false);
            Solid analysis = part.Forms.Any(f => !f.Suppressed) ? SheetMetalForming.RestoreMaterial(edited, part, false) : (Solid)edited.Clone();
            analysis.Shells[0].CombineConnectedFaces(f => f.Surface is PlaneSurface);
            var regions = Regions(part);
            var plane = PlaneOf(part); double t = part.Rules.Thickness;
            // The other side of the sheet, a thickness below the plane and facing the other way, in the plane's own u and v.
            var below = new PlaneSurface(plane.Location - t * plane.Normal.Normalized, plane.DirectionX, plane.DirectionY, -plane.Normal.Normalized);
            foreach (var band in regions.Where(r => r.Curved && !part.IsFlatBend(r.Bend)))
            {
                var bend = part.Bends[band.Bend]; var original = RegionArea(band, plane, t);
                // A bend against the plane's normal starts on the other side of the sheet.
                if (!new PlaneSurface(new Plane(bend.Origin, bend.U, bend.Axis.Normalized)).SameGeometry(new BoundingRect(0, 0, 1, 1), bend.N * plane.Normal > 0 ? plane : below, new BoundingRect(0, 0, 1, 1), Epsilon, out ModOp2D toFlat)) throw SheetMetalOperations.Error("SheetEditRegion");
                var parent = SheetMetalBending.ParentTransform(part, band.Bend);
                // Half-plane size: eight times the edited extent, at least eight, plus 100.
                double extent = Math.Max(1, edited.GetExtent(0).Size) * 8 + 100;
                var faces = analysis.Shells[0].Faces.Select(face => (Face)face.Clone()).ToArray();
                // Brings the edited faces into the parent frame, where the band's cylinders lie at
                // the bend origin.
                foreach (var face in faces) face.Modify(parent.GetInverse());
                CompoundShape Flat(bool side)
                {
                    double radius = bend.Radius + (side ? bend.Thickness : 0);
                    Face material = Face.MakeFace(new CylindricalSurface(bend.Origin + bend.Radius * bend.N, -radius * bend.N, radius * bend.U, bend.Axis.Normalized), new BoundingRect(0, 0, 1, 1));
                    // Each face on the side's cylinder is unwrapped as FoldBand wraps it: angle times
                    // the neutral-fiber radius R + K·t along U, then from the bend's plane into the part's.
                    CompoundShape area = Domain(part, band, plane, extent, faces.Aggregate(Empty(), (shape, face) => MaterialFaceMap(face, material, out ModOp2D map) ? Union(shape, new CompoundShape(face.Area.GetModified(map).GetModified(ModOp2D.Scale(bend.Radius + bend.KFactor * bend.Thickness, 1)).GetModified(toFlat))) : shape));
                    // Only pieces overlapping the old band by more than 1e-8 are kept, so
                    // unrelated material on the same cylinder is dropped.
                    return new(area.SimpleShapes.Where(s => Intersection(new CompoundShape(s), original).Area > 1e-8).ToArray());
                }
                var outer = Flat(true);
                var inner = Flat(false);
                // The inner and outer cylinders must give the same non-empty flat area; otherwise
                // SheetEditBendCut is thrown, with both areas and their differences in Data.
                if (outer.Area < 1e-8 || inner.Area < 1e-8 || Difference(outer, inner).Area > Epsilon || Difference(inner, outer).Area > Epsilon)
                {
                    var error = SheetMetalOperations.Error("SheetEditBendCut");
                    error.Data["Region"] = band.Bend + ":curved"; error.Data["OuterArea"] = outer.Area; error.Data["InnerArea"] = inner.Area; error.Data["OuterOnly"] = Difference(outer, inner).Area; error.Data["InnerOnly"] = Difference(inner, outer).Area;
                    throw error;
                }
                // Geometry is replaced only when the area really changed, so unchanged bands keep
                // their stored solids.
                if (Difference(outer, original).Area > Epsilon || Difference(original, outer).Area > Epsilon) band.Geometry = Solids(outer, plane, t);
            }
            foreach (var region in regions.Where(r => !r.Curved || part.IsFlatBend(r.Bend)))
            {
                var original = RegionArea(region, plane, t);
                // The rest region stays at identity, bands of flat bends use ParentTransform, and
                // panels use PanelTransform.
                var placement = region.Bend < 0 ? ModOp.Identity : region.Curved ? SheetMetalBending.ParentTransform(part, region.Bend) : SheetMetalBending.PanelTransform(part, region.Bend);
                CompoundShape Exterior(bool outer)
                {
                    // The inner side is the plane itself, the outer side the one below it.
                    Face material = Face.MakeFace(outer ? below : plane, new BoundingRect(0, 0, 1, 1));
                    // PlanarMaterialFace converts plane-like faces to PlaneSurface, so
                    // MaterialFaceMap can match them against the plane.
                    var faces = analysis.Shells[0].Faces.Select(face => PlanarMaterialFace((Face)face.Clone())).ToArray();
                    foreach (var face in faces) face.Modify(placement.GetInverse());
                    CompoundShape area = faces.Aggregate(Empty(), (shape, face) => MaterialFaceMap(face, material, out ModOp2D map) ? Union(shape, new CompoundShape(face.Area.GetModified(map))) : shape);
                    return new(area.SimpleShapes.Where(s => Intersection(new CompoundShape(s), original).Area > 1e-8).ToArray());
                }
                var outerArea = Exterior(true); var innerArea = Exterior(false);
                // When some bends are unfolded or suppressed, both areas are further clipped to
                // the region's Domain.
                if (part.UnfoldedBends.Count > 0 || part.SuppressedBends.Count > 0)
                {
                    double extent = Math.Max(1, edited.GetExtent(0).Size) * 8 + 100;
                    outerArea = Domain(part, region, plane, extent, outerArea);
                    innerArea = Domain(part, region, plane, extent, innerArea);
                }
                // Both sheet sides must cover the same non-empty area, or SheetEditThickness is
                // thrown with diagnostic areas.
                if (outerArea.Area < 1e-8 || innerArea.Area < 1e-8 || Difference(outerArea, innerArea).Area > Epsilon || Difference(innerArea, outerArea).Area > Epsilon)
                {
                    var error = SheetMetalOperations.Error("SheetEditThickness");
                    error.Data["Region"] = region.Bend + ":" + region.Curved; error.Data["OuterArea"] = outerArea.Area; error.Data["InnerArea"] = innerArea.Area; error.Data["OuterOnly"] = Difference(outerArea, innerArea).Area; error.Data["InnerOnly"] = Difference(innerArea, outerArea).Area;
                    throw error;
                }
                if (Difference(outerArea, original).Area > Epsilon || Difference(original, outerArea).Area > Epsilon) region.Geometry = Solids(outerArea, plane, t);
            }
            part.DevelopedRegions = regions; part.FlatCuts.Clear(); part.Version = 3;
            var rebuilt = SheetMetalBending.Build(part, false);
            // Both solids have their connected faces combined, so region seams do not affect the
            // comparison.
            var normalizedEdited = (Solid)edited.Clone(); normalizedEdited.Shells[0].CombineConnectedFaces();
            rebuilt.Shells[0].CombineConnectedFaces();
            if (!SameExterior(normalizedEdited, rebuilt)) throw SheetMetalOperations.Error("FoldedChanged");
            UpdateExtents(part);
        }
        /// <summary>
        /// Same exterior when Same says so, or when each solid's faces are covered by the other's.
        /// </summary>
        internal static bool SameExterior(Solid first, Solid second)
        {
            if (SheetMetalBending.Same(first, second)) return true;
            return Contains(first, second) && Contains(second, first);
        }
        /// <summary>
        /// Each face of source must be covered, up to Epsilon of area, by faces of target on the
        /// same surface with the same outward normal. A dot product of at least .999999 allows
        /// about 0.08°. Candidate areas are mapped into the face's u and v.
        /// </summary>
        internal static bool Contains(Solid source, Solid target)
        {
            foreach (Face face in source.Shells[0].Faces)
            {
                CompoundShape remainder = new(face.Area); BoundingRect plane = face.Domain;
                foreach (Face candidate in target.Shells[0].Faces)
                {
                    if (!candidate.Surface.SameGeometry(candidate.Domain, face.Surface, face.Domain, Epsilon, out ModOp2D map)) continue;
                    GeoPoint2D inner = candidate.Area.GetSomeInnerPoint();
                    GeoPoint middle = candidate.Surface.PointAt(inner);
                    double orientation = (candidate.OrientedOutward ? 1 : -1), faceOrientation = (face.OrientedOutward ? 1 : -1);
                    GeoVector a = orientation * candidate.Surface.GetNormal(inner).Normalized;
                    // The face normal is taken at the candidate's inner point, so both normals are
                    // compared at the same 3D spot.
                    GeoVector b = faceOrientation * face.Surface.GetNormal(face.Surface.PositionOf(middle)).Normalized;
                    if (a * b < .999999) continue;
                    SimpleShape shifted = candidate.Area.GetModified(map);
                    BoundingRect extent = shifted.GetExtent(); GeoPoint2D center = extent.GetCenter();
                    double du = face.Surface.IsUPeriodic ? face.Surface.UPeriod : 0, dv = face.Surface.IsVPeriodic ? face.Surface.VPeriod : 0;
                    // On periodic surfaces the candidate is shifted by the nearest period multiple
                    // and its neighbours. With period 2π, face centre 0 and candidate centre 6.2,
                    // the nearest shift is −2π, so −4π, −2π and 0 are tried.
                    double nearestU = du > 0 ? Math.Round((plane.GetCenter().x - center.x) / du) * du : 0;
                    double nearestV = dv > 0 ? Math.Round((plane.GetCenter().y - center.y) / dv) * dv : 0;
                    foreach (double deltaU in du > 0 ? new[] { nearestU - du, nearestU, nearestU + du } : new[] { 0.0 })
                        foreach (double deltaV in dv > 0 ? new[] { nearestV - dv, nearestV, nearestV + dv } : new[] { 0.0 })
                        {
                            SimpleShape periodic = shifted.GetModified(ModOp2D.Translate(deltaU, deltaV));
                            remainder = Difference(remainder, new(periodic));
                        }
                }
                if (remainder.Area > Epsilon) return false;
            }
            return true;
        }
        /// <summary>
        /// The developed (flat) solid with the borders of the bend regions of the part as edges, so that
        /// the regions can be picked and edited one by one.
        /// </summary>
        internal static Solid WithRegionEdges(Solid developed, SheetMetalPart part)
        {
            // Works in the same reference plane and rule thickness as every other step.
            PlaneSurface plane = PlaneOf(part); double t = part.Rules.Thickness;
            GeoVector n = plane.Normal.Normalized;
            // Each region's area is extruded far beyond both sides of the sheet (forms stand out of
            // it), and the developed solid is cut into one piece per region with it.
            double height = Math.Max(1, developed.GetExtent(0).Size) * 2 + t;
            var areas = Regions(part).Select(r => (region: r, area: RegionArea(r, plane, t))).ToList();
            var pieces = new List<Solid>();
            foreach (var (region, area) in areas)
                foreach (SimpleShape shape in area.SimpleShapes)
                {
                    // The cutter runs from height above the plane down to height + t below it,
                    // past the sheet's span from the plane to t under it. An extent of 10 with t=2
                    // gives height 22 and a cutter from +22 to −24.
                    var raised = (PlaneSurface)plane.Clone(); raised.Modify(ModOp.Translate(height * n));
                    var cutter = (Solid)Make3D.MakePrism(Face.MakeFace(raised, shape.Clone()), -(2 * height + t) * n, null, false);
                    pieces.AddRange(Solid.Intersect((Solid)developed.Clone(), cutter) ?? Array.Empty<Solid>());
                }
            // The pieces must give back the whole developed material, or a region border missed it.
            double whole = developed.Volume(0);
            // The volume tolerance is max(1e-5, volume·1e-6).
            if (pieces.Count == 0 || Math.Abs(pieces.Sum(p => p.Volume(0)) - whole) > Math.Max(1e-5, whole * 1e-6))
                throw SheetMetalOperations.Error("SheetEditRegion");
            Solid united = pieces[0]; pieces.RemoveAt(0);
            while (pieces.Count > 0)
            {
                int i = 0; Solid next = null;
                // The loop's increment runs after the successful Unite as well, so the merged
                // piece sits at i−1.
                for (; i < pieces.Count && next == null; i++) next = Solid.Unite(united, pieces[i]);
                if (next == null) throw SheetMetalOperations.Error("Disconnected");
                united = next; pieces.RemoveAt(i - 1);
            }
            // Unlike Build(flat), the planar faces are not combined, so the region borders stay as edges;
            // every face is marked with the region (bend index and curved or panel) its inner point lies in.
            foreach (Face face in united.Shells[0].Faces)
            {
                GeoPoint inner = face.Surface.PointAt(face.Area.GetSomeInnerPoint());
                GeoPoint2D uv = plane.PositionOf(inner);
                // The first region whose area contains the face's projected point owns the face;
                // faces matching no region stay unmarked.
                var owner = areas.FirstOrDefault(a => a.area.Contains(uv, true));
                if (owner.region != null) face.UserData[RegionFaceMarker] = owner.region.Bend + ":" + (owner.region.Curved ? "curved" : "flat");
            }
            SheetMetalOperations.ValidateSolid(united);
            return united;
        }
    }
}
