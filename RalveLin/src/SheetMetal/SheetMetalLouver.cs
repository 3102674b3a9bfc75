/*
 * Makes the tool and footprint solids for a louver out of the emboss forming code. A closed emboss
 * with twice the louver diameter is built, and only its x ≥ 0 half is kept. The tool is that
 * raised half united with a cut region: a footprint widened by 2t, less the retained half of the
 * closed tool's footprint.
 */
namespace RalveLin.SheetMetal;

using GeoObject;
using Shapes;

internal static class SheetMetalLouver
{
    /// <summary>
    /// Copies every form parameter except Kind, which becomes Emboss, and Diameter, which is
    /// doubled. Example: a diameter of 10 gives a closed tool of 20.
    /// </summary>
    private static SheetMetalForm ClosedTool(SheetMetalForm f)
        => new() { Kind = SheetMetalFormKind.Emboss, Diameter = 2 * f.Diameter, Height = f.Height, RootRadius = f.RootRadius, CrownRadius = f.CrownRadius, Span = f.Span, PilotDiameter = f.PilotDiameter };
    private static Solid RetainHalf(Solid source)
    {
        // The margin m is at least 1, so the box fully encloses the solid in Y and Z and past
        // Xmax. Its X range starts at 0, so only the x ≥ 0 part survives the intersection.
        BoundingCube bounds = source.GetBoundingCube(); double m = System.Math.Max(1, bounds.Size);
        Solid half = Make3D.MakeBox(new GeoPoint(0, bounds.Ymin - m, bounds.Zmin - m), (bounds.Xmax + m) * GeoVector.XAxis, (bounds.Ymax - bounds.Ymin + 2 * m) * GeoVector.YAxis, (bounds.Zmax - bounds.Zmin + 2 * m) * GeoVector.ZAxis);
        Solid[]? pieces = Solid.Intersect(source, half);
        // Fails when the intersection is empty or splits into more than one solid.
        if (pieces == null || pieces.Length != 1) throw SheetMetalOperations.Error("Disconnected");
        SheetMetalOperations.ValidateSolid(pieces[0]); return pieces[0];
    }
    internal static Solid CreateTool(SheetMetalForm form, double t)
    {
        form.Validate(t, false);
        Solid raised = RetainHalf(SheetMetalForming.CreateTool(ClosedTool(form), t));
        Solid cutFootprint = RetainHalf(SheetMetalForming.CreateFootprint(ClosedTool(form), t, t));
        // The full footprint (margin 0) minus the half footprint made with margin t; this must
        // leave a single solid.
        Solid[]? cut = Solid.Subtract(CreateFootprint(form, t, 0), cutFootprint);
        if (cut == null || cut.Length != 1) throw SheetMetalOperations.Error("Disconnected");
        Solid result = Solid.Unite(raised, cut[0]); SheetMetalOperations.ValidateSolid(result); return result;
    }
    internal static Solid CreateFootprint(SheetMetalForm form, double t, double margin)
    {
        form.Validate(t, false);
        SheetMetalForm closed = ClosedTool(form);
        // The footprint diameter is the closed diameter plus 2t. Example: diameter 10 with t = 1
        // gives 20 + 2 = 22.
        return SheetMetalForming.CreateFootprint(new() { Kind = closed.Kind, Diameter=closed.Diameter+2*t, Height=closed.Height, RootRadius=closed.RootRadius, CrownRadius=closed.CrownRadius, Span=closed.Span, PilotDiameter=closed.PilotDiameter }, t, margin);
    }
}
