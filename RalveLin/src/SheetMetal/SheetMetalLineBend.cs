/*
 * Adds one bend along a line drawn on a planar face of a sheet metal part, then refolds the part.
 * The line is traced to the panel that owns it, either the base or an existing flange, and mapped
 * into that panel's unfolded frame. There, a band as wide as the bend allowance splits the panel
 * into a fixed piece and a moving piece. Existing sibling bends are moved to the new bend when
 * they attach to the moving piece. The two pieces and the band are then written back into the
 * part's stored geometry before the bend is appended and the part is rebuilt.
 */
namespace RalveLin.SheetMetal;

using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;

/// <summary>Interactive bend on a chosen straight line of a face.</summary>
public static class SheetMetalLineBend {
    public static Solid Create(Solid source, Line line, Face face, SheetMetalRules rules, double angle)
        => Create(source, line, face, rules, angle, 0);
    /// <summary>
    /// Throws unless the part is recognized, a part with bends is in the Folded state, the source
    /// still matches the last stored geometry, the angle lies strictly between 0 and 180 and the
    /// line lies in the selected planar face.
    /// </summary>
    public static Solid Create(Solid source, Line line, Face face, SheetMetalRules rules, double angle, int position)
    {
        rules.Validate();
        var sheet = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
        if (sheet.Bends.Count > 0 && sheet.State != "Folded") throw SheetMetalOperations.Error("RefoldFirst");
        if (sheet.LastGeometry is not null && !SheetMetalBending.Same(source, SheetMetalBending.Read(sheet.LastGeometry)))
            throw SheetMetalOperations.Error("FoldedChanged");
        if (line is null || line.Length < 1e-7 || !double.IsFinite(angle) || angle <= 0 || angle >= 180)
            throw SheetMetalOperations.Error("PositiveBendOnly");
        if (face?.Surface is not PlaneSurface basePlane || !source.Shells[0].Faces.Contains(face))
            throw SheetMetalOperations.Error("SelectBaseFace");
        if (System.Math.Abs(basePlane.Plane.Distance(line.StartPoint)) > 1e-6 || System.Math.Abs(basePlane.Plane.Distance(line.EndPoint)) > 1e-6)
            throw SheetMetalOperations.Error("BendLineAcross");
        sheet.BaseGeometry ??= SheetMetalBending.Snapshot(source);

        int panelIndex = -2; FlatSheetInfo? info = null; Line? localLine = null; var mod = ModOp.Identity;
        // Tries the base panel (-1) and then each flange, and stops at the first panel with a face
        // parallel to the mapped normal that holds both line ends on its plane and contains the
        // line's midpoint.
        for (int ap = -1; ap < sheet.Bends.Count; ++ap) {
            var inv = SheetMetalBending.PanelTransform(sheet, ap).GetInverse();
            var candidate = (Line)line.Clone(); candidate.Modify(inv);
            var panel = SheetMetalBending.PanelGeometry(sheet, ap);
            var ln = inv * basePlane.Normal.Normalized;
            var match = panel.Shells[0].Faces.FirstOrDefault(f => {
                if (f.Surface is not PlaneSurface ps || ps.Normal.Normalized * ln <= .9999999) return false;
                if (System.Math.Abs(ps.Plane.Distance(candidate.StartPoint)) >= 1e-6 || System.Math.Abs(ps.Plane.Distance(candidate.EndPoint)) >= 1e-6) return false;
                return f.Area.Contains(ps.PositionOf(candidate.PointAt(.5)), true);
            });
            if (match is null) continue;
            info = SheetMetalOperations.RecognizeFlat(panel, match); panelIndex = ap; localLine = candidate; mod = inv; break;
        }
        if (info is null) throw SheetMetalOperations.Error("BendPanel");
        if (System.Math.Abs(info.Thickness - rules.Thickness) > 1e-6) throw SheetMetalOperations.Error("ThicknessMismatch");
        var tangent = -info.Extrusion.Normalized;
        var axis = localLine!.StartDirection.Normalized;
        // In the support plane's 2D coordinates the line becomes x = 0, running from y = 0 to its
        // length, and x grows along outward.
        var outward = (axis ^ tangent).Normalized;
        var setback = SheetMetalDimensions.Setback(position, angle, rules.Radius, info.Thickness, rules.KFactor);
        if (setback > 1e-8) localLine.Modify(ModOp.Translate(-setback * outward));
        var origin = localLine.StartPoint;
        var support = new PlaneSurface(new Plane(origin, outward, axis));
        info.BaseFace.Surface.SameGeometry(info.BaseFace.Domain, support, info.BaseFace.Domain, 1e-6, out var s2d);
        var movingFlat = info.BaseFace.Area.GetModified(s2d);
        var bend = new SheetMetalBend {
            Start = SheetMetalBend.Pack(origin), Along = SheetMetalBend.Pack(localLine.EndPoint - origin),
            Outward = SheetMetalBend.Pack(outward), Normal = SheetMetalBend.Pack(tangent),
            Angle = angle, Radius = rules.Radius, Thickness = info.Thickness,
            KFactor = rules.EffectiveK(info.Thickness, rules.Radius, angle),
            ParentBend = panelIndex >= 0 ? panelIndex : null
        };
        var ba = bend.Allowance;
        // The band covers x from 0 to ba along the whole line length. It must lie wholly inside
        // the selected face, and removing it must split the flat into exactly two pieces.
        var bendCutter = new CompoundShape(new SimpleShape(Border.MakeRectangle(0, ba, 0, localLine.Length)));
        var faceInPanel = (Face)face.Clone(); faceInPanel.Modify(mod);
        if (!faceInPanel.Surface.SameGeometry(faceInPanel.Domain, support, faceInPanel.Domain, 1e-6, out var supportMod))
            throw SheetMetalOperations.Error("BendLineAcross");
        var band = CompoundShape.Difference(bendCutter, new CompoundShape(faceInPanel.Area.GetModified(supportMod)), 1e-8);
        if (band.SimpleShapes.Any(s => System.Math.Abs(s.Area) > 1e-6)) throw SheetMetalOperations.Error("BendLineAcross");
        var split = CompoundShape.Difference(new CompoundShape(movingFlat), bendCutter, 1e-8).SimpleShapes;
        if (split.Length != 2) throw SheetMetalOperations.Error("BendLineAcross");
        // The moving piece is the one holding the point just past the band at half the line
        // length.
        var moving = split.FirstOrDefault(s => s.Contains(new GeoPoint2D(ba + 1e-5, localLine.Length / 2), false));
        if (moving is null) throw SheetMetalOperations.Error("BendLineAcross");
        var fixedFlat = split.Single(s => !ReferenceEquals(s, moving));

        int newIndex = sheet.Bends.Count;
        // True when no interval that Clip returns for the attachment is longer than 1e-6, once
        // scaled by the child's axis length.
        var containsAttachment = (SimpleShape shape, Line2D attachment, SheetMetalBend child) => {
            double[] ivs = shape.Clip(attachment, false);
            for (int i = 0; i < ivs.Length; i += 2)
                if ((ivs[i + 1] - ivs[i]) * child.Axis.Length > 1e-6) return false;
            return true;
        };
        // Each sibling's attachment line is inset 1e-6 at both ends and shifted 1e-5 against its
        // U. With developed regions only x is tested: a sibling at or before x = 0 stays, one at
        // or beyond ba moves to the new bend, and one between throws.
        foreach (var child in sheet.Bends.Where(b => b.ParentBend == bend.ParentBend)) {
            var start = support.PositionOf(child.Origin + 1e-6 * child.Axis.Normalized - 1e-5 * child.U);
            var end = support.PositionOf(child.Origin + child.Axis - 1e-6 * child.Axis.Normalized - 1e-5 * child.U);
            if (sheet.DevelopedRegions is null) {
                var attachment = new Line2D(start, end);
                if (containsAttachment(fixedFlat, attachment, child)) continue;
                if (containsAttachment(moving, attachment, child)) { child.ParentBend = newIndex; continue; }
                throw SheetMetalOperations.Error("BendAcrossExisting");
            }
            if (System.Math.Max(start.x, end.x) <= 1e-6) continue;
            if (System.Math.Min(start.x, end.x) >= ba - 1e-6) child.ParentBend = newIndex;
            else throw SheetMetalOperations.Error("BendAcrossExisting");
        }
        Solid Slice(SimpleShape shape)
        {
            var body = Make3D.MakePrism(Face.MakeFace(support.Clone(), shape), info!.Extrusion, null, false) as Solid;
            SheetMetalOperations.ValidateSolid(body!);
            return body!;
        }
        var fixedBody = Slice(fixedFlat);
        var movingBody = Slice(moving);
        // This is the flange length beyond the band; a moving piece reaching x = 53 with ba = 3
        // gives 50.
        bend.Length = moving.GetExtent().Right - ba;
        bend.MovingFlatGeometry = SheetMetalBending.Snapshot(movingBody);
        // The parent's flat region takes the fixed body, and the new bend gets its flange plus a
        // box for the band, allowance by axis by thickness. Without developed regions, the fixed
        // body replaces the base or parent flange geometry.
        if (sheet.DevelopedRegions is not null) {
            sheet.DevelopedRegions.Single(r => r.Bend == panelIndex && !r.Curved).Geometry = new List<string> { SheetMetalBending.Snapshot(fixedBody) };
            sheet.DevelopedRegions.Add(new SheetMetalRegion { Bend = newIndex, Geometry = new List<string> { bend.MovingFlatGeometry } });
            sheet.DevelopedRegions.Add(new SheetMetalRegion { Bend = newIndex, Curved = true, Geometry = new List<string> { SheetMetalBending.Snapshot(
                Make3D.MakeBox(bend.Origin - bend.Thickness * bend.N, bend.Allowance * bend.U, bend.Axis, bend.Thickness * bend.N)) } });
        } else if (panelIndex < 0) sheet.BaseGeometry = SheetMetalBending.Snapshot(fixedBody);
        else sheet.Bends[panelIndex].MovingFlatGeometry = SheetMetalBending.Snapshot(fixedBody);
        // The bend is appended only after every check passes, so a thrown error leaves Bends
        // without it.
        sheet.Bends.Add(bend);
        var folded = SheetMetalBending.Build(sheet, false);
        SheetMetalBending.Store(folded, source, sheet, false);
        return folded;
    }
}
