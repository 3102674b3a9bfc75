using RalveLin;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.SheetMetal;

namespace RalveLin.Tests
{
    public class SheetMetalTests
    {
        // Every name is a command id when it is the name CommandId gives for its value; the other names
        // of the same command (the ribbon's and the form's) are refused, as are numbers and other cases.
        [Fact]
        public void EveryCommandIdParsesBackToItsCommand()
        {
            foreach (string name in Enum.GetNames(typeof(SheetMetalCommand)))
            {
                var value = (SheetMetalCommand)Enum.Parse(typeof(SheetMetalCommand), name);
                string id = "MenuId.SheetMetal." + name;
                Assert.Equal(id == SheetMetalCommandAction.CommandId(value), SheetMetalCommandAction.TryParseCommand(id, out SheetMetalCommand parsed));
                Assert.True(SheetMetalCommandAction.TryParseCommand(SheetMetalCommandAction.CommandId(value), out parsed));
                Assert.Equal(value, parsed);
            }
            // The ribbon's and the shortcuts' ids reach the action's commands; the action's own names are not ids.
            Assert.True(SheetMetalCommandAction.TryParseCommand("MenuId.SheetMetal.Setup", out SheetMetalCommand setup));
            Assert.Equal(SheetMetalCommand.Settings, setup);
            Assert.True(SheetMetalCommandAction.TryParseCommand("MenuId.SheetMetal.Loft", out SheetMetalCommand loft));
            Assert.Equal(SheetMetalCommand.Roll, loft);
            Assert.False(SheetMetalCommandAction.TryParseCommand("MenuId.SheetMetal.Roll", out _));
            Assert.False(SheetMetalCommandAction.TryParseCommand("MenuId.SheetMetal.3", out _));
            Assert.False(SheetMetalCommandAction.TryParseCommand("MenuId.SheetMetal.unfold", out _));
            Assert.False(SheetMetalCommandAction.TryParseCommand(null, out _));
        }

        // 90° bend, inner radius 2, thickness 1, K 0.4: the neutral arc is π/2 · 2.4 ≈ 3.770, half of it is the
        // setback of reference 3; an outer dimension of 20 leaves a straight leg of 20 - 3 = 17.
        [Fact]
        public void BendAllowanceAndSetbacks()
        {
            Assert.Equal(Math.PI / 2 * 2.4, 2 * SheetMetalDimensions.Setback(3, 90, 2, 1, 0.4), 9);
            Assert.Equal(17, SheetMetalDimensions.StraightLength(20, 2, 90, 2, 1), 9);
            Assert.Throws<InvalidOperationException>(() => SheetMetalDimensions.Setback(1, 180, 2, 1));
            Assert.Throws<InvalidOperationException>(() => SheetMetalDimensions.StraightLength(3, 2, 90, 2, 1));
        }

        // A 40 x 20 plate of 1 (thickness 1, radius 1, K 0.4) with a 90° flange of 10 on its top edge at x = 40.
        private static Solid FlangedPlate()
        {
            var rules = new SheetMetalRules { Thickness = 1, Radius = 1, KFactor = 0.4 };
            Polyline outline = Polyline.Construct();
            outline.SetPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(40, 0, 0), new GeoPoint(40, 20, 0), new GeoPoint(0, 20, 0) }, true);
            Solid plate = SheetMetalOperations.CreatePlate(outline, rules, 0);
            Edge edge = plate.Shells[0].Edges.First(e => e.Curve3D is Line && Math.Abs(e.Curve3D.StartPoint.x - 40) < 1e-9 && Math.Abs(e.Curve3D.EndPoint.x - 40) < 1e-9 && Math.Abs(e.Curve3D.StartPoint.z - 1) < 1e-9 && Math.Abs(e.Curve3D.EndPoint.z - 1) < 1e-9);
            return SheetMetalBending.AddFlange(plate, edge, rules, 10, 90);
        }
        // A 40 x 20 plate of 1 with one 90° flange of 10 on its right edge: unfolded, the blank is
        // 40 + π/2 · (1 + 0.4 · 1) + 10 ≈ 52.199 long.
        [Fact]
        public void FlangeOnPlateWhoseBendGrazesThePlateFaces()
        {
            // the bend cylinders touch the plate's top and bottom planes along the edge: the union must stay valid (AddFlange validates it)
            Solid folded = FlangedPlate();
            Assert.Equal(800 + 20 * (Math.PI / 4 * (4 - 1) + 10), folded.Volume(1e-6), 3);
        }
        // Unfolded, the same part lies flat as one blank of 40 + π/2 · 1.4 + 10 by 20 by 1; with K 0.4 the neutral fibre lies
        // nearer the inside than the middle of the sheet, so the blank holds less than the folded part (π/4 · 3 per unit width in the bend).
        [Fact]
        public void FlatLengthOfOneBend()
        {
            Solid folded = FlangedPlate();
            Solid flat = SheetMetalBending.Unfold(folded);
            BoundingCube extent = flat.GetBoundingCube();
            Assert.Equal(40 + Math.PI / 2 * 1.4 + 10, Math.Max(extent.Xmax - extent.Xmin, extent.Ymax - extent.Ymin), 6);
            Assert.Equal(20 * (40 + Math.PI / 2 * 1.4 + 10), flat.Volume(1e-6), 3);
        }
        // The bend is picked by its cylindrical face and opened to 45°: the flange keeps its 10, the bend holds π/8 · 3 per unit
        // width, and the blank shortens to 40 + π/4 · 1.4 + 10. A plane face is no bend.
        [Fact]
        public void BendAngleEditedThroughItsFace()
        {
            Solid folded = FlangedPlate();
            Assert.Throws<InvalidOperationException>(() => SheetMetalBending.FindBend(folded, folded.Shells[0].Faces.First(f => f.Surface is PlaneSurface)));
            Solid edited = SheetMetalBending.Edit(folded, folded.Shells[0].Faces.First(f => f.Surface is CylindricalSurface), 45, 1, 10);
            Assert.Equal(800 + 20 * (Math.PI / 8 * 3 + 10), edited.Volume(1e-6), 3);
            Assert.Equal(40 + Math.PI / 4 * 1.4 + 10, SheetMetalBending.Unfold(edited).GetBoundingCube().Xmax, 6);
        }
        // A second flange of 10 on the top edge of the first bends the other way, so its bend starts on the other side of the
        // sheet. A hole of radius 3 drilled down through it is taken over when the part is unfolded: both bends are unwrapped back
        // into their bands, and the blank of 40 + 2 · π/2 · 1.4 + 20 by 20 by 1 keeps the hole (9π).
        [Fact]
        public void HoleDrilledThroughAFoldedFlangeIsKeptInTheBlank()
        {
            Solid flanged = FlangedPlate();
            Edge top = flanged.Shells[0].Edges.First(e => e.Curve3D is Line && new[] { e.Curve3D.StartPoint, e.Curve3D.EndPoint }.All(p => Math.Abs(p.x - 42) < 1e-9 && Math.Abs(p.z - 12) < 1e-9));
            Solid folded = SheetMetalBending.AddFlange(flanged, top, new SheetMetalRules { Thickness = 1, Radius = 1, KFactor = 0.4 }, 10, 90);
            Solid drilled = Solid.Subtract(folded, Make3D.MakeCylinder(new GeoPoint(49, 10, 0), 3 * GeoVector.XAxis, 30 * GeoVector.ZAxis)).Single();
            drilled.CopyAttributes(folded);
            Solid flat = SheetMetalBending.Unfold(drilled);
            Assert.Equal(20 * (40 + Math.PI * 1.4 + 20) - 9 * Math.PI, flat.Volume(1e-6), 3);
            Assert.Equal(drilled.Volume(1e-6), SheetMetalBending.Refold(flat).Volume(1e-6), 3);
        }
        // With the bend suppressed the folded part is one flat sheet. A hole of radius 3 through it is taken over when it is
        // unfolded; a pocket of the same size from the top side only leaves the two sides of the sheet unequal by 9π and is refused.
        [Fact]
        public void ThroughHoleIsTakenOverAndOneSidedPocketIsRefused()
        {
            Solid folded = SheetMetalBendManagement.Apply(FlangedPlate(), 0, SheetMetalBendOperation.Suppress);
            Solid Cut(double bottom)
            {
                Solid cut = Solid.Subtract(folded, Make3D.MakeCylinder(new GeoPoint(20, 10, bottom), 3 * GeoVector.XAxis, 20 * GeoVector.ZAxis)).Single();
                cut.CopyAttributes(folded);
                return cut;
            }
            Assert.Equal(20 * (40 + Math.PI / 2 * 1.4 + 10) - 9 * Math.PI, SheetMetalBending.Unfold(Cut(-5)).Volume(1e-6), 3);
            var refused = Assert.Throws<InvalidOperationException>(() => SheetMetalBending.Unfold(Cut(0.5)));
            Assert.Equal(9 * Math.PI, (double)refused.Data["OuterOnly"], 3);
            Assert.Equal(0, (double)refused.Data["InnerOnly"], 3);
        }
    }
}
