/*
 * Cuts a narrow gap out of a sheet-metal solid, either as a strip along a line lying on one planar
 * face (Slit) or at the meeting line of two perpendicular planar flanges (Corner). Both entry
 * points check their arguments, use Mate to find the opposite face and the sheet thickness, build
 * one or two oversized boxes and pass them, each tagged with a face, to Apply. For a folded part,
 * Apply finds each face's panel, stores the removed pieces in that panel's frame and rebuilds the
 * folded solid; otherwise it subtracts the boxes directly. SheetMetalRollData is a separate
 * settings holder with a placement frame, validation and a derived minimum version.
 */
using System;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.SheetMetal;

public static class SheetMetalRip {
	/// <summary>
	/// Rejects gaps of 1e-6 or less and any side other than 0, 1 or 2; Slit and Corner trace how
	/// each side value splits the gap.
	/// </summary>
	static void Parameters(double gap, int side) {
		if (!double.IsFinite(gap) || gap <= 1e-6 || side < 0 || side > 2)
			throw SheetMetalOperations.Error("RipParameters");
	}

	static void FaceOn(Solid body, Face face) {
		SheetMetalOperations.ValidateSolid(body);
		// The face must be planar and belong to the first shell, because later steps cast its
		// surface to PlaneSurface.
		if (face?.Surface is not PlaneSurface || !body.Shells[0].Faces.Contains(face))
			throw SheetMetalOperations.Error("SelectBaseFace");
	}

	// The nearest opposite planar face whose area, moved onto the selected face, overlaps it; with the thickness between them.
	static (Face Face, double Distance) Mate(Solid body, Face face) {
		var plane = (PlaneSurface)face.Surface;
		var n = plane.Normal.Normalized;
		// Candidates have a normal within 1e-7 of exactly opposite to n, and their distance is how
		// far their plane lies behind the selected face, against n. Only positive distances are
		// tried, nearest first; a face at z = 2 with normal +z and an opposite face at z = 0 gives
		// distance 2.
		foreach (var c in body.Shells[0].Faces.Where(f => f != face && f.Surface is PlaneSurface d && d.Normal.Normalized * n < -1 + 1e-7)
			.Select(f => (Face: f, Distance: -(((PlaneSurface)f.Surface).Location - plane.Location) * n)).Where(p => p.Distance > 1e-6).OrderBy(p => p.Distance)) {
			var candidate = (Face)c.Face.Clone();
			// Shifting the copy by distance along n lays it on the selected face's plane, so
			// SameGeometry yields the parameter map m and the areas can be intersected; an
			// opposite face offset sideways, overlapping by 1e-6 or less, is skipped.
			candidate.Modify(ModOp.Translate(c.Distance * n));
			if (candidate.Surface.SameGeometry(candidate.Domain, face.Surface, face.Domain, 1e-6, out var m) &&
				CompoundShape.Intersection(new CompoundShape(face.Area), new CompoundShape(candidate.Area.GetModified(m)), 1e-7).Area > 1e-6)
				return c;
		}
		throw SheetMetalOperations.Error("RipThickness");
	}

	static SheetMetalPart Prepared(Solid source) {
		var part = SheetMetalPart.Prepared(source);
		// A folded part is accepted only while the solid still matches the geometry stored at the
		// last fold; a null part passes through and sends Apply down the plain subtraction path.
		if (part?.State == "Folded")
			SheetMetalDevelopedEditing.UseParametricRegions(part);
		if (part?.State == "Folded" && !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
			throw SheetMetalOperations.Error("FoldedChanged");
		return part;
	}

	/// <summary>
	/// Picks the panel whose planar face, placed by PanelTransform, coincides with the visible face
	/// and overlaps it most; index -1 is tried alongside bend indices 0 to Count - 1, and -2 means
	/// nothing overlapped by more than 1e-8.
	/// </summary>
	static int Panel(SheetMetalPart part, Face visible) {
		int found = -2;
		double overlap = 1e-8;
		for (int i = -1; i < part.Bends.Count; i++) {
			var panel = SheetMetalBending.PanelGeometry(part, i);
			panel.Modify(SheetMetalBending.PanelTransform(part, i));
			foreach (var face in panel.Shells[0].Faces.Where(f => f.Surface is PlaneSurface)) {
				if (!face.Surface.SameGeometry(face.Domain, visible.Surface, visible.Domain, 1e-6, out var m))
					continue;
				double o = CompoundShape.Intersection(new CompoundShape(face.Area.GetModified(m)), new CompoundShape(visible.Area), 1e-7).Area;
				if (o > overlap) {
					overlap = o;
					found = i;
				}
			}
		}
		return found == -2 ? throw SheetMetalOperations.Error("RipPanel") : found;
	}

	// Replaces each plane by an orthonormal plane of the same geometry.
	static Solid MetricPlanes(Solid source) {
		var result = (Solid)source.Clone();
		foreach (var face in result.Shells[0].Faces) {
			if (face.Surface is not PlaneSurface p)
				continue;
			var x = p.DirectionX.Normalized;
			var metric = new PlaneSurface(new Plane(p.Location, x, p.Normal.Normalized ^ x));
			// The surface is swapped only when SameGeometry confirms the same plane and supplies
			// the map m, so outlines keep their model-space shape while parameter distances on the
			// face become model distances.
			if (p.SameGeometry(face.Domain, metric, face.Domain, 1e-7, out var m))
				face.ModifySurface(metric, m);
		}
		return result;
	}

	static Solid Apply(Solid source, SheetMetalPart part, params (Solid Cut, Face Face)[] cuts) {
		cuts = cuts.Select(c => (MetricPlanes(c.Cut), c.Face)).ToArray();
		if (part?.State == "Folded") {
			int removed = 0;
			foreach (var cut in cuts) {
				int panel = Panel(part, cut.Face);
				// PanelTransform places the panel where it sits in the folded solid, the frame the
				// boxes were built in; the intersection there is the removed material, and the
				// inverse carries it back so FlatCuts holds it in panel coordinates for Build.
				var unfold = SheetMetalBending.PanelTransform(part, panel);
				var pieces = MetricPlanes(SheetMetalBending.PanelGeometry(part, panel));
				pieces.Modify(unfold);
				foreach (var piece in Solid.Intersect(pieces, cut.Cut) ?? []) {
					if (piece.Volume(0) < 1e-8)
						continue;
					piece.Modify(unfold.GetInverse());
					SheetMetalOperations.RecognizeFlat(piece);
					part.FlatCuts.Add(SheetMetalBending.Snapshot(piece));
					removed++;
				}
			}
			if (removed == 0)
				throw SheetMetalOperations.Error("NoMaterialRemoved");
			// Even with pieces recorded, the rebuilt solid must be at least 1e-8 smaller in volume
			// than the source before it is stored.
			var folded = SheetMetalBending.Build(part, false);
			if (source.Volume(0) - folded.Volume(0) < 1e-8)
				throw SheetMetalOperations.Error("NoMaterialRemoved");
			SheetMetalBending.Store(folded, source, part, false);
			return folded;
		}
		// Each box is subtracted in turn and must leave exactly one solid; a cut that splits the
		// part throws Disconnected.
		var result = MetricPlanes(source);
		foreach (var cut in cuts) {
			var pieces = Solid.Subtract(result, cut.Cut);
			if (pieces is not [var piece])
				throw SheetMetalOperations.Error("Disconnected");
			result = piece;
			SheetMetalOperations.ValidateSolid(result);
		}
		if (source.Volume(0) - result.Volume(0) < 1e-8)
			throw SheetMetalOperations.Error("NoMaterialRemoved");
		result.CopyAttributes(source);
		// Hole metadata is dropped from the copied attributes; for a part without bends, its
		// stored geometry is cleared, the placement entry removed and the part JSON rewritten.
		foreach (string key in HoleEditing.MetadataKeys)
			result.UserData.RemoveUserData(key);
		if (part != null && part.Bends.Count == 0) {
			SheetMetalOperations.RecognizeFlat(result);
			part.BaseGeometry = null;
			part.LastGeometry = null;
			result.UserData.RemoveUserData("CyneVia.SheetMetal.Placement.v1");
			result.UserData["CyneVia.SheetMetal.Part.v1"] = part.ToJson();
		}
		return result;
	}

	public static Solid Slit(Solid source, Face face, Line line, double gap, int side) {
		Parameters(gap, side);
		FaceOn(source, face);
		var plane = (PlaneSurface)face.Surface;
		if (line == null || line.Length < 1e-6 || Math.Abs(plane.Plane.Distance(line.StartPoint)) > 1e-6 || Math.Abs(plane.Plane.Distance(line.EndPoint)) > 1e-6)
			throw SheetMetalOperations.Error("RipLine");
		var part = Prepared(source);
		var (mate, thickness) = Mate(source, face);
		var n = plane.Normal.Normalized;
		var dir = line.EndPoint - line.StartPoint;
		// cutDir lies in the face plane, perpendicular to the line.
		var cutDir = (dir.Normalized ^ n).Normalized;
		// With gap 1, left is 0 for side 0 (strip on the +cutDir side), -1 for side 1 and -0.5 for
		// side 2. Margin is 1% of thickness but at least 1e-3; thickness 2 gives 0.02.
		double left = side == 1 ? -gap : side == 0 ? 0 : -gap / 2, margin = Math.Max(1e-3, thickness * .01);
		// The box starts margin above the face and reaches thickness + 2·margin against the
		// normal, so it passes through both the face and its mate with margin to spare.
		var cut = Make3D.MakeBox(line.StartPoint + left * cutDir + margin * n, gap * cutDir, dir, -(thickness + 2 * margin) * n);
		var side2 = new Line2D(plane.PositionOf(line.StartPoint), plane.PositionOf(line.EndPoint));
		// Clip returns parameter intervals in pairs; any interval longer than 1e-6 once scaled by
		// the line length rejects the line.
		double[] clip = face.Area.Clip(side2, false);
		for (int i = 0; i < clip.Length; i += 2)
			if ((clip[i + 1] - clip[i]) * line.Length > 1e-6)
				throw SheetMetalOperations.Error("RipLine");
		var target = new PlaneSurface(new Plane(line.StartPoint, cutDir, dir.Normalized));
		target.SameGeometry(face.Domain, face.Surface, face.Domain, 1e-6, out var toFace);
		// The target's axes are cutDir and the line direction, so the rectangle left..left+gap by
		// 0..length, mapped into face parameters, is the strip the box removes; it must lie inside
		// the face within 1e-7.
		var region = new CompoundShape(new SimpleShape(Border.MakeRectangle(left, left + gap, 0, line.Length)).GetModified(toFace));
		if (CompoundShape.Difference(region, new CompoundShape(face.Area), 1e-7).Area > 1e-7)
			throw SheetMetalOperations.Error("RipLine");
		// The mate, moved onto the face plane, must also cover the whole strip, so the cut meets
		// full thickness everywhere.
		var other = (Face)mate.Clone();
		other.Modify(ModOp.Translate(thickness * n));
		if (!other.Surface.SameGeometry(other.Domain, face.Surface, face.Domain, 1e-6, out var m) ||
			CompoundShape.Difference(region, new CompoundShape(other.Area.GetModified(m)), 1e-7).Area > 1e-7)
			throw SheetMetalOperations.Error("RipThickness");
		return Apply(source, part, (cut, face));
	}

	public static Solid Corner(Solid source, Edge edge, double gap, int side) {
		if (edge?.Curve3D is not Line || !source.Shells[0].Edges.Contains(edge))
			throw SheetMetalOperations.Error("RipCorner");
		var faces = edge.Faces.Distinct().ToArray();
		if (faces.Length != 2)
			throw SheetMetalOperations.Error("RipCorner");
		return Corner(source, faces, gap, side);
	}

	// Two perpendicular flanges must not be joined by a curved face; a side with zero gap gets no cut.
	public static Solid Corner(Solid source, Face[] faces, double gap, int side) {
		Parameters(gap, side);
		if (faces?.Length != 2 || faces[0] == faces[1])
			throw SheetMetalOperations.Error("TwoFlanges");
		foreach (var face in faces)
			FaceOn(source, face);
		var part = Prepared(source);
		// Corner refuses parts in the unfolded state.
		if (part?.State == "Unfolded")
			throw SheetMetalOperations.Error("RefoldFirst");
		var pf = (PlaneSurface)faces[0].Surface;
		var pg = (PlaneSurface)faces[1].Surface;
		var nf = pf.Normal.Normalized;
		var ng = pg.Normal.Normalized;
		if (Math.Abs(nf * ng) > 1e-7)
			throw SheetMetalOperations.Error("RipCorner");
		var (mateA, distA) = Mate(source, faces[0]);
		var (mateB, distB) = Mate(source, faces[1]);
		// A non-planar face other than a and b that touches edges of both joins the flanges by a
		// curve; the outer pair and the mate pair are both checked.
		bool CurvedBridge(Face a, Face b) => a.AllEdges.SelectMany(e => e.Faces).Intersect(b.AllEdges.SelectMany(e => e.Faces))
			.Any(f => f != a && f != b && f.Surface is not PlaneSurface);
		if (CurvedBridge(faces[0], faces[1]) || CurvedBridge(mateA, mateB))
			throw SheetMetalOperations.Error("RipCorner");
		// Adding the ng component keeps the point on plane f, since ng is perpendicular to nf, and
		// puts it on plane g, so reference lies on the planes' meeting line, which runs along
		// axis.
		var reference = pf.Location + (pg.Location - pf.Location) * ng * ng;
		var axis = (nf ^ ng).Normalized;
		var centerA = faces[0].Vertices.Select(v => v.Position).Aggregate(GeoPoint.Origin, (a, p) => a + (p - GeoPoint.Origin) / faces[0].Vertices.Length);
		var centerB = faces[1].Vertices.Select(v => v.Position).Aggregate(GeoPoint.Origin, (a, p) => a + (p - GeoPoint.Origin) / faces[1].Vertices.Length);
		// inward is true when face A's vertex average lies on the negative-ng side of plane g;
		// face B must sit on the matching side of plane f.
		bool inward = (centerA - reference) * ng < 0;
		if (inward != (centerB - reference) * nf < 0)
			throw SheetMetalOperations.Error("RipCorner");
		var lower = inward ? mateA : faces[0];
		var upper = inward ? mateB : faces[1];
		// low and high are the overlap along axis of the two faces' vertex ranges, measured from
		// reference; ranges 0..40 and 5..50 give 5..40.
		double low = Math.Max(lower.Vertices.Min(v => (v.Position - reference) * axis), upper.Vertices.Min(v => (v.Position - reference) * axis));
		double high = Math.Min(lower.Vertices.Max(v => (v.Position - reference) * axis), upper.Vertices.Max(v => (v.Position - reference) * axis));
		if (high - low < 1e-6)
			throw SheetMetalOperations.Error("RipCorner");
		// Otherwise reference moves to the meeting line of the mate planes and the normals flip,
		// so the boxes start from that line and extend across both thicknesses toward the other
		// pair of planes.
		if (!inward) {
			reference -= distA * nf + distB * ng;
			nf = -nf;
			ng = -ng;
		}
		// Side 0 puts the whole gap on A's box, 1 on B's, 2 half on each; gap 1 with side 2 gives
		// 0.5 and 0.5.
		double gapA = side == 1 ? 0 : side == 0 ? gap : gap / 2;
		double gapB = side == 0 ? 0 : side == 1 ? gap : gap / 2, margin = Math.Max(1e-3, Math.Min(distA, distB) * .01);
		// Origin lies margin outside both planes at the low end; with distA = distB = 2 and gapA
		// 1, margin is 0.02 and cutA measures 2.02 by 3.02 by high - low.
		var origin = reference + low * axis + margin * (nf + ng);
		var cutA = Make3D.MakeBox(origin, -(distA + margin) * nf, -(distB + gapA + margin) * ng, (high - low) * axis);
		var cutB = Make3D.MakeBox(origin, -(distA + gapB + margin) * nf, -(distB + margin) * ng, (high - low) * axis);
		if (gapA == 0)
			return Apply(source, part, (cutB, faces[1]));
		if (gapB == 0)
			return Apply(source, part, (cutA, faces[0]));
		return Apply(source, part, (cutA, faces[0]), (cutB, faces[1]));
	}
}

public sealed class SheetMetalRollData {
	public int LoftKind { get; set; }
	public int FormingMode { get; set; }
	public int SeamMode { get; set; }
	public double SeamAngle { get; set; }
	/// <summary>
	/// SeamAngle -30 gives (-30 + 360) % 360 = 330 degrees, about 5.76 radians; any SeamMode other
	/// than 1 gives 0.
	/// </summary>
	internal double SeamRadians => SeamMode == 1 ? ((SeamAngle % 360 + 360) % 360) * Math.PI / 180 : 0;
	public double CornerRadius { get; set; }
	public double TopCornerRadius { get; set; }
	/// <summary>
	/// The first matching condition wins: LoftKind 2 with only TopCornerRadius 5 and FormingMode 0
	/// fails the 13 and 12 tests, since kind 2 ignores TopCornerRadius, and gets 10.
	/// </summary>
	internal int MinimumVersion => SeamMode == 1 ? 16 : LoftKind == 3 && (CornerRadius > 0 || TopCornerRadius > 0 || FormingMode == 1) ? 13 : LoftKind is 2 or 3 && (CornerRadius > 0 || FormingMode == 1) ? 12 : FormingMode == 1 ? 11 : LoftKind != 0 ? 10 : 9;

	public double BottomWidth { get; set; } = 80; public double BottomDepth { get; set; } = 60;
	public double TopWidth { get; set; } = 50; public double TopDepth { get; set; } = 40;
	public double SeamGap { get; set; } = 1;
	public int Segments { get; set; } = 32;
	public double BottomRadius { get; set; } = 30; public double TopRadius { get; set; } = 30;
	public double Height { get; set; } = 50; public double Angle { get; set; } = 350;
	/// <summary>
	/// Origin and the X, Y, Z axes form the placement frame as three-number arrays; Validate
	/// demands unit axes and an orthogonal Placement.
	/// </summary>
	public double[] Origin { get; set; } = [0, 0, 0];
	public double[] X { get; set; } = [1, 0, 0];
	public double[] Y { get; set; } = [0, 1, 0];
	public double[] Z { get; set; } = [0, 0, 1];
	public double OffsetX { get; set; } public double OffsetY { get; set; }
	/// <summary>
	/// Maps the world origin and unit axes onto Origin and X, Y, Z.
	/// </summary>
	internal ModOp Placement => ModOp.Fit(GeoPoint.Origin, [GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis],
		new GeoPoint(Origin[0], Origin[1], Origin[2]), [Vector(X), Vector(Y), Vector(Z)]);
	internal static GeoVector Vector(double[] v) => new(v[0], v[1], v[2]);
	/// <summary>
	/// Only the frame moves; sizes, offsets and angles stay as they are.
	/// </summary>
	internal void Transform(ModOp m) {
		Origin = SheetMetalBend.Pack(m * new GeoPoint(Origin[0], Origin[1], Origin[2]));
		X = SheetMetalBend.Pack(m * Vector(X)); Y = SheetMetalBend.Pack(m * Vector(Y)); Z = SheetMetalBend.Pack(m * Vector(Z));
	}
	internal void Validate() {
		if (FormingMode is < 0 or > 1)
			throw SheetMetalOperations.Error("InvalidData");
		if (SeamMode is < 0 or > 1 || !double.IsFinite(SeamAngle))
			throw SheetMetalOperations.Error("InvalidData");
		if (!double.IsFinite(CornerRadius) || CornerRadius < 0 || !double.IsFinite(TopCornerRadius) || TopCornerRadius < 0)
			throw SheetMetalOperations.Error("InvalidData");
		// FormingMode 1 picks the rounded or smooth validator by LoftKind; a nonzero LoftKind with
		// FormingMode 0 uses the plain loft one, and these run before the general checks below.
		if (FormingMode == 1 && LoftKind >= 2)
			SheetMetalRoundedLoft.Validate(this);
		else if (FormingMode == 1) SheetMetalSmoothLoft.Validate(this);
		else if (LoftKind != 0) SheetMetalLoft.Validate(this);
		if (new[] { BottomRadius, TopRadius, Height, Angle }.Any(v => !double.IsFinite(v) || v <= 1e-6) || Angle >= 360 ||
			new[] { Origin, X, Y, Z }.Any(v => v is not { Length: 3 } || v.Any(x => !double.IsFinite(x))))
			throw SheetMetalOperations.Error("InvalidData");
		// Runs after the array checks, so Vector and Placement only index finite three-element
		// arrays.
		if (new[] { X, Y, Z }.Any(v => Math.Abs(Vector(v).Length - 1) > 1e-8) || !Placement.IsOrthogonal)
			throw SheetMetalOperations.Error("RigidOnly");
	}
}
