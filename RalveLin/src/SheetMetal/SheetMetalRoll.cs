/*
 * Builds roll-formed sheet metal parts, both folded and as flat blanks, and creates them, edits
 * their sizes or rules and switches them between folded and unfolded states. Create and Edit keep
 * a private copy of the roll data in a SheetMetalPart, snapshot the flat build as BaseGeometry,
 * then build the result and record it with SheetMetalBending.Store. Before rebuilding, the
 * incoming solid is compared with the stored LastGeometry. A difference is kept only on an
 * unfolded part, as flat machining; otherwise it raises an error.
 */
using System.Text.Json;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal;

public static class SheetMetalRoll
{
    /// <summary>
    /// The checks run in order, so a stored machined flat blank wins over every parametric route.
    /// The rounded-rectangle curved loft test must also come before the general curved loft test
    /// that would otherwise catch it.
    /// </summary>
    internal static Solid Build(SheetMetalPart part, bool flat)
    {
        if (part.RollFlatGeometry != null)
            return flat ? SheetMetalBending.Read(part.RollFlatGeometry) : SheetMetalLoftMachining.Build(part);
        if (SheetMetalLoftSeam.UsesDevelopedCut(part.Roll))
            return SheetMetalLoftSeam.Build(part, flat);
        if (part.Roll.FormingMode == SheetMetalFormingMode.DevelopableCurvedLoft && part.Roll.LoftKind >= SheetMetalLoftKind.RoundedRectangleToCircle)
            return SheetMetalRoundedLoft.Build(part, flat);
        if (part.Roll.FormingMode == SheetMetalFormingMode.DevelopableCurvedLoft)
            return SheetMetalSmoothLoft.Build(part, flat);
        if (part.Roll.LoftKind != SheetMetalLoftKind.AxisSymmetric)
            return SheetMetalLoft.Build(part, flat);
        // Axis-symmetric case: a conical or cylindrical band with BottomRadius at z = 0 and
        // TopRadius at z = Height, swept through Angle degrees.
        var dimensions = part.Roll;
        dimensions.Validate();
        double thickness = part.Rules.Thickness;
        double kFactor = part.Rules.KFactor;
        double bottom = dimensions.BottomRadius;
        double top = dimensions.TopRadius;
        double height = dimensions.Height;
        double angle = dimensions.Angle * Math.PI / 180.0;
        double radiusDifference = top - bottom;
        double slant = Math.Sqrt(radiusDifference * radiusDifference + height * height);
        // (cosine, sin) is the unit slant direction in the XZ plane, so thickness times (sin,
        // -cosine) is perpendicular to it; the profile below uses that offset for the second face.
        double sin = height / slant, cosine = radiusDifference / slant;
        Solid result;
        var profile = Path.Construct();
        if (!flat)
        {
            var points = new[] { new GeoPoint(bottom, 0.0, 0.0), new GeoPoint(top, 0.0, height), new GeoPoint(top + thickness * sin, 0.0, height - thickness * cosine), new GeoPoint(bottom + thickness * sin, 0.0, -thickness * cosine) };
            profile.Set(Enumerable.Range(0, 4).Select(i => (ICurve)Line.TwoPoints(points[i], points[(i + 1) % 4])).ToArray());
            result = (Solid)Make3D.MakeRevolution(profile, GeoPoint.Origin, GeoVector.ZAxis, angle);
            // The revolution runs from 0 to angle, so the gap is centred at pi + angle/2, and this
            // rotation moves that centre to SeamRadians. Example: angle 3pi/2 puts the gap centre
            // at 7pi/4; turning it by SeamRadians + pi/4 gives SeamRadians + 2pi.
            if (dimensions.SeamMode == SheetMetalSeamMode.Radians)
                result.Modify(ModOp.Rotate(GeoVector.ZAxis, dimensions.SeamRadians + (2 * Math.PI - angle) / 2));
        }
        else
        {
            // Neutral-layer radii: the neutral surface lies k*thickness from the inner face, which
            // adds k*thickness*sin to the radius.
            double innerRadius = bottom + kFactor * thickness * sin;
            double outerRadius = top + kFactor * thickness * sin;
            // A cylinder unrolls to a rectangle whose length is angle times the neutral radius.
            if (Math.Abs(radiusDifference) < 1e-8)
                result = Make3D.MakeBox(new GeoPoint(0.0, 0.0, -thickness), angle * innerRadius * GeoVector.XAxis, height * GeoVector.YAxis, thickness * GeoVector.ZAxis);
            else
            {
                // A cone circle of radius r unrolls to an arc of radius r*slant/|dr| about the
                // apex, and the sweep shrinks by |dr|/slant so that arc length is kept. Example
                // with bottom 30, top 60, height 40 and k ignored: slant 50, radii 50 and 100, a
                // full turn gives about 3.77 rad, and 100*3.77 is about 377, which is 2pi*60.
                double innerSlantRadius = Math.Min(innerRadius, outerRadius) * slant / Math.Abs(radiusDifference);
                double outerSlantRadius = Math.Max(innerRadius, outerRadius) * slant / Math.Abs(radiusDifference);
                double slantAngle = angle * Math.Abs(radiusDifference) / slant;
                var outer = Ellipse.Construct(); outer.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, outerSlantRadius, 0.0, slantAngle);
                var inner = Ellipse.Construct(); inner.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, innerSlantRadius, slantAngle, -slantAngle);
                profile.Set([outer, Line.TwoPoints(outer.EndPoint, inner.StartPoint), inner, Line.TwoPoints(inner.EndPoint, outer.StartPoint)]);
                result = (Solid)Make3D.MakePrism(profile, -thickness * GeoVector.ZAxis);
            }
        }
        SheetMetalOperations.ValidateSolid(result);
        result.Modify(dimensions.Placement);
        return result;
    }

    public static Solid Create(SheetMetalRules rules, SheetMetalRollData dimensions)
    {
        rules.Validate();
        dimensions.Validate();
        // Rules with a bend table are rejected, because roll forming here uses KFactor.
        if (rules.BendTable != null)
            throw SheetMetalForming.Error("ロール成形にはK係数を使用します。プレス曲げの補正表を解除してください。");
        var part = new SheetMetalPart
        {
            Rules = rules.Clone(),
            Roll = JsonSerializer.Deserialize<SheetMetalRollData>(JsonSerializer.Serialize(dimensions))
        };
        // The flat blank is built first, so BaseGeometry holds it before the folded solid is
        // stored.
        Solid flat = Build(part, true);
        part.BaseGeometry = SheetMetalBending.Snapshot(flat);
        Solid final = Build(part, false);
        SheetMetalBending.Store(final, final, part, false);
        return final;
    }

    /// <summary>
    /// Copies the stored roll data, replaces only the four main sizes and hands over to the full
    /// Edit. The angle is in degrees, as Build expects.
    /// </summary>
    public static Solid Edit(
        Solid source,
        double bottom,
        double top,
        double height,
        double angle,
        SheetMetalRules rules = null
    )
    {
        var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
        if (part.Roll == null) throw SheetMetalOperations.Error("SelectRoll");
        var dimensions = JsonSerializer.Deserialize<SheetMetalRollData>(JsonSerializer.Serialize(part.Roll));
        dimensions.BottomRadius = bottom;
        dimensions.TopRadius = top;
        dimensions.Height = height;
        dimensions.Angle = angle;
        return Edit(source, dimensions, rules);
    }

    public static Solid Edit(Solid source, SheetMetalRollData dimensions, SheetMetalRules rules = null)
    {
        var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
        if (part.Roll == null) throw SheetMetalOperations.Error("SelectRoll");
        // If an unfolded part differs from its stored geometry, the changes are kept as flat
        // machining. Any other difference makes CheckUnchanged throw.
        if (part.State == "Unfolded" && !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            SheetMetalLoftMachining.AcceptFlat(source, part);
        else
            CheckUnchanged(source, part);
        bool hadFlatMachining = part.RollFlatGeometry != null;
        // Existing flat machining is captured before RollFlatGeometry is cleared, and it is
        // applied again after BaseGeometry is rebuilt.
        if (hadFlatMachining) SheetMetalLoftParameterEditing.Capture(part);
        dimensions.Validate();
        var updated = JsonSerializer.Deserialize<SheetMetalRollData>(JsonSerializer.Serialize(dimensions));
        // The placement fields come from the stored part, so an edit doesn't move the part.
        updated.Origin = part.Roll.Origin;
        updated.X = part.Roll.X;
        updated.Y = part.Roll.Y;
        updated.Z = part.Roll.Z;
        part.Roll = updated;
        if (rules != null)
        {
            rules.Validate();
            if (rules.BendTable != null) throw SheetMetalOperations.Error("InvalidRules");
            part.Rules = rules.Clone();
        }
        // This must be cleared before Build, or Build would return the stored machined blank
        // instead of the new sizes.
        part.RollFlatGeometry = null;
        part.BaseGeometry = SheetMetalBending.Snapshot(Build(part, true));
        if (hadFlatMachining) SheetMetalLoftParameterEditing.Apply(part);
        bool wasFlat = part.State == "Unfolded";
        Solid final = Build(part, false);
        // The part comes back in the state it was in: a flat build if it was unfolded, otherwise
        // the folded one.
        Solid state = wasFlat ? Build(part, true) : final;
        SheetMetalBending.Store(state, source, part, wasFlat);
        return state;
    }

    internal static void CheckUnchanged(Solid source, SheetMetalPart part)
    {
        if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            throw SheetMetalOperations.Error("RollMachined");
    }

    /// <summary>
    /// flat = true unfolds and false folds back. Only folding back may accept edits made to the
    /// flat solid; unfolding requires an unchanged folded solid.
    /// </summary>
    internal static Solid ChangeState(Solid source, SheetMetalPart part, bool flat)
    {
        if (flat && part.State == "Unfolded") throw SheetMetalOperations.Error("AlreadyFlat");
        if (!flat && part.State != "Unfolded") throw SheetMetalOperations.Error("NotUnfolded");
        if (!flat && !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            SheetMetalLoftMachining.AcceptFlat(source, part);
        else
            CheckUnchanged(source, part);
        Solid result = Build(part, flat);
        SheetMetalBending.Store(result, source, part, flat);
        return result;
    }
}
