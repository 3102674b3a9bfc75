/*
 * Builds flat sheet-metal plates, recognizes a solid as a flat sheet, and partially unfolds or
 * refolds bent parts. CreatePlate extrudes a closed planar profile by the rule thickness and
 * stores the part data as JSON in the solid's UserData. RecognizeFlat finds two parallel planar
 * faces with matching boundaries where every other face is a side wall, and returns the base face
 * and the vector to the opposite face. RemovedFlatMaterial uses that result to turn an edited flat
 * solid into prisms of the removed material. The partial-unfold code finds which panel a face
 * belongs to, changes the set of unfolded bends, rebuilds the part, and moves the result back so
 * the fixed panel does not move.
 */
namespace RalveLin.SheetMetal
{
	using GeoObject;
	using System;
    using System.Collections.Generic;
	using System.Linq;
	using UserInterface;
    using Shapes;

    public static class SheetMetalOperations
    {
        /// <summary>
        /// Scales the parameter-space area by the length of the cross product of the plane's
        /// direction vectors, which converts it to world area. For example, perpendicular
        /// directions of length 2 and 3 turn a parameter area of 5 into 30. A non-planar face
        /// yields 0.
        /// </summary>
        internal static double PlanarArea(Face face) => face.Surface is PlaneSurface plane
            ? Math.Abs(face.Area.Area) * (plane.DirectionX ^ plane.DirectionY).Length
            : 0;

        /// <summary>
        /// Looks up the message under the "SheetMetal.Error." prefix, so "InvalidSolid" reads the
        /// string "SheetMetal.Error.InvalidSolid".
        /// </summary>
        internal static InvalidOperationException Error(string key) => new(StringTable.GetString("SheetMetal.Error." + key));

        public static void ValidateSolid(Solid solid)
        {
            // The rest of the code indexes Shells[0] directly, so this requires exactly one shell
            // and a strict diagnostic pass at 1e-6.
            if (solid is null || solid.Shells.Length != 1 || !BRepDiagnostics.ValidateSolidStrict(solid, 1e-6, out _))
                throw Error("InvalidSolid");
        }

		public static Solid CreatePlate(IGeoObject profile, SheetMetalRules rules, int side)
			=> CreatePlate(profile, rules, side, Plane.XYPlane);

        /// <summary>
        /// Also accepts an open polyline whose last point repeats the first, for example a square
        /// given as five points. At least four points are needed, which is a triangle plus its
        /// closing point.
        /// </summary>
        internal static bool IsClosedPlateProfile(ICurve curve)
        {
            if (curve.IsClosed)
                return true;
            return curve is Polyline polyline && polyline.PointCount >= 4 && Precision.IsEqual(curve.StartPoint, curve.EndPoint);
        }

		public static Solid CreatePlate(IGeoObject profile, SheetMetalRules rules, int side, Plane referencePlane)
		{
			rules.Validate();
			if (profile is not ICurve || !IsClosedPlateProfile((ICurve)profile) || ((ICurve)profile).GetPlanarState() != PlanarState.Planar)
				throw Error("ClosedProfile");
            var shape = profile.Clone();
            // Drops the repeated closing vertex and marks the polyline closed, so five points
            // become a closed loop of four.
            if (shape is Polyline polyline && !polyline.IsClosed)
                polyline.SetPoints(polyline.Vertices.Take(polyline.PointCount - 1).ToArray(), true);
            if (shape is Ellipse ellipse)
            {
                // An ellipse is replaced by a path made of its two halves, split at parameter 0.5.
                var path = Path.Construct();
                path.Set(((ICurve)ellipse).Split(.5));
                shape = path;
            }
			var profileCurve = (ICurve)profile;
			var normal = profileCurve.GetPlane().Normal.Normalized;
			var local = referencePlane.ToLocal(normal);
			// Takes the first non-negligible component of the normal in reference-plane
			// coordinates, checking z, then y, then x, and makes it positive. As a result, the
			// same side value extrudes the same way whichever way the profile's normal points. For
			// example, a local normal of (0,0,-1) becomes +z.
			double axis = Math.Abs(local.z) > 1e-9 ? local.z : (Math.Abs(local.y) > 1e-9 ? local.y : local.x);
			if (axis < 0)
				normal = -normal;
			// Side 1 extrudes against the normal and any other value extrudes along it. Side 2
			// then shifts the profile back by half, so a thickness of 2 spans -1 to +1 around the
			// profile plane.
			var extrusion = rules.Thickness * (side == 1 ? -normal : normal);
            if (side == 2)
                shape.Modify(ModOp.Translate(-.5 * extrusion));
            var result = Make3D.MakePrism(shape, extrusion, null, false) as Solid;
            ValidateSolid(result);
            result.UserData["CyneVia.SheetMetal.Part.v1"] = new SheetMetalPart { Rules = rules.Clone() }.ToJson();
            return result;
        }

        /// <summary>
        /// In the edited solid, finds the face coplanar with the original base face and requires an
        /// unchanged extrusion vector. Both areas are compared in the original's parameter space,
        /// and any added material is rejected. The pieces left by subtracting the kept area from
        /// the whole are extruded by the original extrusion and returned.
        /// </summary>
        internal static Solid[] RemovedFlatMaterial(Solid original, Solid edited)
        {
            var before = RecognizeFlat(original);
            var after = edited.Shells[0].Faces.FirstOrDefault(f => f.Surface is PlaneSurface &&
                f.Surface.SameGeometry(f.Domain, before.BaseFace.Surface, before.BaseFace.Domain, 1e-7, out _));
            if (after is null)
                throw Error("FlatCutsOnly");
            var editedInfo = RecognizeFlat(edited, after);
            if ((editedInfo.Extrusion - before.Extrusion).Length > 1e-7)
                throw Error("FlatCutsOnly");
            after = editedInfo.BaseFace;
            // The modification maps the edited face's parameters onto the original face's
            // parameters, so both outlines share one 2D system.
            after.Surface.SameGeometry(after.Domain, before.BaseFace.Surface, before.BaseFace.Domain, 1e-7, out var modification);
            var whole = new CompoundShape(before.BaseFace.Area);
            var kept = new CompoundShape(after.Area.GetModified(modification));
            // Any area in the edited outline that lies outside the original counts as added
            // material. Only removals that pass through the full thickness are accepted.
            if (CompoundShape.Difference(kept, whole, 1e-7).SimpleShapes.Any(s => Math.Abs(s.Area) > 1e-8))
                throw Error("FlatCutsOnly");
            var cut = CompoundShape.Difference(whole, kept, 1e-7);
            var result = cut.SimpleShapes.Where(s => Math.Abs(s.Area) > 1e-8).Select(s =>
                Make3D.MakePrism(Face.MakeFace(before.BaseFace.Surface.Clone(), s), before.Extrusion, null, false) as Solid).ToArray();
            foreach (var removed in result)
                ValidateSolid(removed);
            return result;
        }

        public static FlatSheetInfo RecognizeFlat(Solid source, Face? selected = null)
        {
            ValidateSolid(source);
            if (selected is not null && !source.Shells[0].Faces.Contains(selected))
                throw Error("UniformFlatOnly");
            // When regions are marked as developed, this works on a clone whose connected planar
            // faces are merged. The selected face is then found again in the clone as the coplanar
            // face containing an inner point of the old face.
            if (source.Shells[0].Faces.Any(f => f.UserData.ContainsData("CyneVia.SheetMetal.DevelopedRegion")))
            {
                var prior = selected;
                source = (Solid)source.Clone();
                source.Shells[0].CombineConnectedFaces(f => f.Surface is PlaneSurface);
                if (prior is not null)
                {
                    var point = prior.Surface.PointAt(prior.Area.GetSomeInnerPoint());
                    selected = source.Shells[0].Faces.FirstOrDefault(f =>
                        f.Surface is PlaneSurface && f.Surface.SameGeometry(f.Domain, prior.Surface, prior.Domain, 1e-7, out _) &&
                        f.Area.Contains(f.Surface.PositionOf(point), true));
                    if (selected is null)
                        throw Error("UniformFlatOnly");
                }
            }
            var faces = source.Shells[0].Faces;
            var candidates = selected is not null
                ? new[] { selected }
                : faces.Where(f => f.Surface is PlaneSurface).ToArray();
            FlatSheetInfo? bestAll = null;
            double bestArea = 0;
            foreach (var face in candidates)
            {
                if (!faces.Contains(face) || face.Surface is not PlaneSurface plane)
                    continue;
                var normal = plane.Normal.Normalized;
                foreach (var other in faces.Where(f => f != face && f.Surface is PlaneSurface))
                {
                    var otherPlane = (PlaneSurface)other.Surface;
                    // Accepts either orientation of a parallel face. A face in the same plane
                    // (distance below 1e-7) is not a thickness partner.
                    if (Math.Abs(normal * otherPlane.Normal.Normalized) < 0.999999999)
                        continue;
                    // The signed distance along the normal gives shift, which points from the base
                    // face to the opposite face and becomes Extrusion.
                    var distance = (otherPlane.Location - plane.Location) * normal;
                    if (Math.Abs(distance) < 1e-7)
                        continue;
                    var shift = distance * normal;
                    if (!BoundaryMatches(face, other, shift))
                        continue;
                    bool allInBetween = true;
                    // Every remaining face must be a side wall. At its domain center and two
                    // domain corners, its normal must be perpendicular to the base normal within
                    // 1e-7.
                    foreach (var between in faces.Where(f => f != face && f != other))
                    {
                        foreach (var test in new[] {
                            between.Domain.GetCenter(),
                            between.Domain.GetLowerLeft(),
                            between.Domain.GetUpperRight() })
                        {
                            var localNormal = between.Surface.GetNormal(test);
                            if (Math.Abs(localNormal.Normalized * normal) > 1e-7)
                            {
                                allInBetween = false;
                                break;
                            }
                        }
                        if (!allInBetween)
                            break;
                    }
                    if (!allInBetween)
                        continue;
                    var area = PlanarArea(face);
                    // Strictly greater, so on equal areas the first candidate found is kept. If no
                    // pair qualifies, bestAll stays null and the method throws.
                    if (area > bestArea)
                    {
                        bestArea = area;
                        bestAll = new FlatSheetInfo { BaseFace = face, Extrusion = shift };
                    }
                }
            }
            return bestAll ?? throw Error("UniformFlatOnly");
        }

        /// <summary>
        /// Requires equal hole counts. Each edge is sampled at nine parameters from 0 to 1 in steps
        /// of 1/8 and shifted by delta, and every sample must lie within 1e-6 of some edge of the
        /// other face. The check runs both ways, so neither boundary can contain extra pieces.
        /// </summary>
        static bool BoundaryMatches(Face first, Face second, GeoVector shift)
        {
            if (first.HoleCount != second.HoleCount)
                return false;
            var a = first.AllEdges.Where(e => e.Curve3D is not null).ToArray();
            var b = second.AllEdges.Where(e => e.Curve3D is not null).ToArray();
            if (a.Length == 0 || b.Length == 0)
                return false;
            double tolerance = 1e-6;
            bool covers(Edge[] from, Edge[] to, GeoVector delta)
            {
                foreach (var e in from)
                    for (int i = 0; i <= 8; i++)
                    {
                        var point = e.Curve3D.PointAt(i / 8.0) + delta;
                        if (!to.Any(other => other.Curve3D.DistanceTo(point) <= tolerance))
                            return false;
                    }
                return true;
            }
            return covers(a, b, shift) && covers(b, a, -shift);
        }
    }

    public static class SheetMetalPartialUnfold
    {
		internal static int Panel(SheetMetalPart part, Face face)
		{
			if (face?.Surface is not PlaneSurface)
				throw SheetMetalOperations.Error("SelectBaseFace");

			// 境界ではなく平面領域内部の代表点で判定する。Boolean 後の B-Rep では、境界点が
			// 表裏の外側面の境界線上に乗ることがあり、PositionOf が内外いずれにも収束できない。
			var folded = face.Surface.PointAt(face.Area.GetSomeInnerPoint());
			// Tries panels -1 through Bends.Count-1; for example, two bends give -1, 0 and 1. For
			// each panel, it undoes that panel's transform on the face plane and an inner point.
			// The first panel whose geometry has a coplanar face containing the point is returned.
			foreach (int panel in Enumerable.Range(-1, part.Bends.Count + 1))
			{
				var toLocal = SheetMetalBending.PanelTransform(part, panel).GetInverse();
				var local = face.Surface.Clone();
				local.Modify(toLocal);
				var point = toLocal * folded;
				var geometry = SheetMetalBending.PanelGeometry(part, panel);
				if (geometry.Shells[0].Faces.Any(f => f.Surface is PlaneSurface &&
					f.Surface.SameGeometry(f.Domain, local, face.Domain, 1e-7, out _) &&
					f.Area.Contains(f.Surface.PositionOf(point), true)))
					return panel;
			}
			throw SheetMetalOperations.Error("SelectBaseFace");
		}

		public static Solid Unfold(Solid source, Face fixedFace, IEnumerable<Face?>? bendFaces)
		{
			var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
			if (part.State is not ("Folded" or "Partial"))
				throw SheetMetalOperations.Error("AlreadyFlat");
			if (!source.Shells[0].Faces.Contains(fixedFace))
				throw SheetMetalOperations.Error("SelectBaseFace");
			// When the solid differs from the stored last geometry, the edits are absorbed into
			// the part first, so panel lookup uses current data.
			if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
				SheetMetalDevelopedEditing.AcceptFolded(part, source);
			int fixedPanel = Panel(part, fixedFace);
			var sourceTransform = SheetMetalBending.PanelTransform(part, fixedPanel);
			var bends = bendFaces?.Select(f =>
			{
				if (!source.Shells[0].Faces.Contains(f))
					throw SheetMetalOperations.Error("SelectBend");
				return SheetMetalBending.FindBend(source, f);
			}).Distinct().ToArray();
			if (bends is null || bends.Length == 0)
				throw SheetMetalOperations.Error("SelectBend");
            // Developed regions are recomputed before the set of unfolded bends changes.
            part.DevelopedRegions = SheetMetalDevelopedEditing.Regions(part, null);
            part.UnfoldedBends = part.UnfoldedBends.Concat(bends).Distinct().ToList();
			part.PartialFixedPanel = fixedPanel;
			var targetTransform = SheetMetalBending.PanelTransform(part, fixedPanel);
			// The fixed panel's transform is recorded before and after the bends are added.
			// Applying source times the inverse of target moves the rebuilt fixed panel back to
			// its old position.
			var compensation = sourceTransform * targetTransform.GetInverse();
			var result = SheetMetalBending.Build(part, false);
			SheetMetalBending.Store(result, source, part, false);
			part.State = "Partial";
			result.UserData["CyneVia.SheetMetal.Part.v1"] = part.ToJson();
			result.Modify(compensation);
			return result;
		}

		// 部分展開状態から折り直す。
		internal static Solid Refold(Solid source, SheetMetalPart part)
		{
			if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
				SheetMetalDevelopedEditing.AcceptFolded(part, source);
			// The transform is captured before clearing the unfolded bends and again after. The
			// same compensation as in Unfold keeps the fixed panel in place.
			var sourceTransform = SheetMetalBending.PanelTransform(part, part.PartialFixedPanel);
			part.UnfoldedBends.Clear();
			var targetTransform = SheetMetalBending.PanelTransform(part, part.PartialFixedPanel);
			var result = SheetMetalBending.Build(part, false);
			SheetMetalBending.Store(result, source, part, false);
			result.Modify(sourceTransform * targetTransform.GetInverse());
			return result;
		}
	}
}
