/*
 * Punches openings through the top of rectangular draw forms and records those openings from an
 * edited solid. Capture works in each form's local frame: it finds the openings in the crown
 * outline at the outer and inner skin heights, requires the two sets to match, and stores one
 * prism snapshot per opening in CrownCuts. Apply reads those snapshots back, rechecks each opening
 * against the crown outline, moves the prism by the form placement and subtracts it from the
 * solid. Both methods build the prism from the same base height and length, so a captured cut
 * replays unchanged.
 */
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Curve2D;

namespace RalveLin.SheetMetal;

internal static class SheetMetalFormPiercings {
    private const double Epsilon = 1e-7;
    /// <summary>
    /// A null CrownCuts leaves source as is; each subtraction must leave exactly one valid solid,
    /// or the method throws and returns nothing.
    /// </summary>
    internal static Solid Apply(Solid source, SheetMetalForm form, ModOp placement, double thickness)
    {
        var result = source;
        foreach (var snapshot in form.CrownCuts ?? new List<string>()) {
            var cut = SheetMetalBending.Read(snapshot);
            var flat = (Face)cut.Shells[0].Faces.First(f => f.Surface is PlaneSurface p && p.Normal.Normalized.z < -.999).Clone();
            var cutBox = flat.GetExtent(0);
            // Moves the base so its lowest point sits at z = -thickness - 1; a base Capture built
            // is already there and moves by zero.
            flat.Modify(ModOp.Translate(0, 0, -thickness - 1 - cutBox.Zmin));
            var crown = new SheetMetalForm { Diameter = form.Diameter, Span = form.Span, CornerRadius = form.CornerRadius, RootRadius = 0, CrownRadius = 0 };
            var outline = new CompoundShape(Face.MakeFace(new PlaneSurface(Plane.XYPlane), SheetMetalDraw.Outline(crown)).Area);
            var planeAtTransfer = new PlaneSurface(new Plane(new GeoPoint(0, 0, -thickness - 1), GeoVector.XAxis, GeoVector.YAxis));
            // The base must lie in the plane z = -thickness - 1, and its area in that plane may
            // stick out of the crown outline by no more than 1e-8.
            if (!flat.Surface.SameGeometry(flat.Domain, planeAtTransfer, flat.Domain, Epsilon, out var transfer) || CompoundShape.Difference(new CompoundShape(flat.Area.GetModified(transfer)), outline, Epsilon).Area > 1e-8)
                throw SheetMetalForming.Error("成形上面の穴が立上り面にはみ出します。成形寸法または穴位置を確認してください。");
            // The prism runs from z = -thickness - 1 up to Height + thickness + 1; for Height 10
            // and thickness 2 it spans z = -3 to 15.
            var cutter = Make3D.MakePrism(flat, (form.Height + 2 * thickness + 2) * GeoVector.ZAxis, null, false) as Solid ?? throw SheetMetalOperations.Error("FoldedChanged");
            cutter.Modify(placement);
            var cuts = Solid.Subtract(result, cutter);
            if (cuts is not { Length: 1 }) throw SheetMetalOperations.Error("Disconnected");
            result = cuts[0];
            SheetMetalOperations.ValidateSolid(result);
        }
        return result;
    }

    /// <summary>
    /// Replaces CrownCuts on every unsuppressed rectangular draw form; flat selects the unfolded
    /// frame, where the crown top is taken at z = 0 rather than at Height.
    /// </summary>
    internal static void Capture(SheetMetalPart part, Solid edited, bool flat)
    {
        foreach (var form in part.Forms.Where(f => !f.Suppressed && f.Kind == SheetMetalFormKind.RectangularDraw)) {
            var placement = SheetMetalForming.Placement(form);
            // In the folded state the panel transform is applied after the placement, so the
            // inverse brings edited back into the form's own frame.
            if (!flat) placement = SheetMetalBending.PanelTransform(part, form.Panel) * placement;
            var local = (Solid)edited.Clone(); local.Modify(placement.GetInverse());
            var crown = new SheetMetalForm { Diameter = form.Diameter, Span = form.Span, CornerRadius = form.CornerRadius, RootRadius = 0, CrownRadius = 0 };
            var outline = new CompoundShape(Face.MakeFace(new PlaneSurface(Plane.XYPlane), SheetMetalDraw.Outline(crown)).Area);
            // Returns the part of the crown outline that no planar face of the local solid covers
            // in the plane z = height, which is the set of openings at that height.
            CompoundShape Skin(double height)
            {
                var skinPlane = new PlaneSurface(new Plane(new GeoPoint(0, 0, height), GeoVector.XAxis, GeoVector.YAxis));
                var skin = new CompoundShape();
                foreach (var face in local.Shells[0].Faces.Where(f => f.Surface is PlaneSurface)) {
                    if (face.Surface.SameGeometry(face.Domain, skinPlane, face.Domain, Epsilon, out var mod2))
                        skin = CompoundShape.Union(skin, new CompoundShape(face.Area.GetModified(mod2)), Epsilon);
                }
                return CompoundShape.Difference(outline, skin, Epsilon);
            }
            var outer = flat ? 0 : form.Height;
            var thickness = part.Rules.Thickness;
            var skinOuter = Skin(outer);
            var skinInner = Skin(outer - thickness);
            // Both directions of the difference are checked, so an opening that narrows, widens or
            // stops partway through the sheet is rejected.
            if (CompoundShape.Difference(skinOuter, skinInner, Epsilon).Area > Epsilon ||
                CompoundShape.Difference(skinInner, skinOuter, Epsilon).Area > Epsilon)
                throw SheetMetalOperations.Error("SheetEditThickness");
            var cuts = new List<string>();
            // Each segment of an opening's border is sampled at nine points, at parameters 0,
            // 0.125 and so on up to 1, and every sample must lie in the crown outline.
            foreach (var simple in skinOuter.SimpleShapes.Where(s => s.Area > 1e-8)) {
                foreach (var segment in simple.Outline.Segments)
                    for (int i = 0; i <= 8; ++i)
                        if (!outline.Contains(segment.PointAt(i / 8.0), false)) throw SheetMetalOperations.Error("FoldedChanged");
                var cutFlat = Face.MakeFace(new PlaneSurface(new Plane(new GeoPoint(0, 0, -thickness - 1), GeoVector.XAxis, GeoVector.YAxis)), simple);
                var cutter = Make3D.MakePrism(cutFlat, (form.Height + 2 * thickness + 2) * GeoVector.ZAxis, null, false) as Solid ?? throw SheetMetalOperations.Error("FoldedChanged");
                cuts.Add(SheetMetalBending.Snapshot(cutter));
            }
            form.CrownCuts = cuts;
        }
    }
}
