using RalveLin;
using RalveLin.GeoObject;

namespace RalveLin.Tests
{
    public class HoleTests
    {
        // A 40 x 40 x 20 box with its top face at z = 20; holes go in from the top along -Z.
        private static Solid Box()
        {
            return Make3D.MakeBox(new GeoPoint(0, 0, 0), 40 * GeoVector.XAxis, 40 * GeoVector.YAxis, 20 * GeoVector.ZAxis);
        }

        [Fact]
        public void DefinitionWithThreadSurvivesJson()
        {
            var hole = new HoleDefinition { Kind = "ねじ穴", Diameter = 8.376, Depth = 25, Entry = HoleEntry.Chamfer, EntryDiameter = 12, EntryDepth = 2, Thread = MetricThreadCatalog.All.First(r => r.Nominal == 10 && r.Pitch == 1.5).Create() };
            hole.Thread.DepthSettings = new ThreadDepthSettings();
            hole.Designation = hole.Thread.Designation;
            var back = HoleDefinition.FromJson(hole.ToJson());
            Assert.Equal(hole.ToJson(), back.ToJson());
            Assert.Equal("M10×1.5", back.Designation);
            Assert.Equal(2.0, back.Thread.DepthSettings.DepthFactor);
            Assert.Throws<ArgumentException>(() => HoleDefinition.FromJson(""));
        }

        [Fact]
        public void CatalogHoldsCoarseAndFinePitchesWithIsoDiameters()
        {
            var m6 = MetricThreadCatalog.All.Where(r => r.Nominal == 6).ToArray();
            Assert.Equal(new[] { 1.0, 0.75 }, m6.Select(r => r.Pitch));
            var spec = m6[0].Create();
            Assert.Equal(5.35, spec.PitchDiameter, 3);
            Assert.Equal(4.917, spec.MinorDiameter, 3);
            Assert.Equal("M6×1", spec.Designation);
        }

        // M10 x 1.5 in a blind hole with a counterbore 2 deep: the thread starts below the counterbore,
        // is 1.5 D = 15 long, the runout 2.5 P = 3.75 and the allowance 1 P = 1.5, so the drill goes 22.25 deep.
        [Fact]
        public void DepthRulesSizeThreadRunoutAndBore()
        {
            var thread = MetricThreadCatalog.All.First(r => r.Nominal == 10 && r.Pitch == 1.5).Create();
            thread.FullDepth = false;
            thread.DepthSettings = new ThreadDepthSettings { DepthFactor = 1.5 };
            var hole = new HoleDefinition { Diameter = 8.5, Depth = 10, Entry = HoleEntry.Chamfer, EntryDiameter = 12, EntryDepth = 2, Thread = thread };
            thread.DepthSettings.Apply(hole);
            Assert.Equal(2, thread.StartDepth(hole), 9);
            Assert.Equal(15, thread.Depth, 9);
            Assert.Equal(3.75, thread.RunoutLength, 9);
            Assert.Equal(22.25, hole.Depth, 9);
            hole.Validate();
            thread.DepthSettings.DepthFactor = 3;
            Assert.Throws<ArgumentException>(() => hole.Validate());
        }

        [Fact]
        public void ThreadMustEndInsideTheBlindBore()
        {
            var thread = MetricThreadCatalog.All.First(r => r.Nominal == 6 && r.Pitch == 1).Create();
            thread.FullDepth = false;
            thread.Depth = 12;
            var hole = new HoleDefinition { Diameter = 5, Depth = 10, Thread = thread };
            Assert.Throws<ArgumentException>(() => hole.Validate());
            hole.Diameter = 6.5;
            hole.Depth = 20;
            Assert.Throws<ArgumentException>(() => hole.Validate());
        }

        // A counterbored through hole: bore 6.6 through 20 and a counterbore 11 x 6.5 (the M6 preset).
        [Fact]
        public void CounterboredThroughHoleRemovesItsVolume()
        {
            var preset = BoltHolePreset.All.First(p => p.Size == "M6");
            var hole = new HoleDefinition { Diameter = preset.Diameter, Through = true, Entry = HoleEntry.Chamfer, EntryDiameter = preset.CounterboreDiameter, EntryDepth = preset.CounterboreDepth };
            Solid box = Box();
            var location = HoleLocation.Create(new GeoPoint(20, 20, 20), -GeoVector.ZAxis);
            Solid tool = HoleGeometry.MakeTool(hole, location, box.GetBoundingCube());
            Solid[] result = Solid.Subtract(box, tool);
            Assert.Single(result);
            double removed = Math.PI / 4 * (preset.CounterboreDiameter * preset.CounterboreDiameter * preset.CounterboreDepth + preset.Diameter * preset.Diameter * (20 - preset.CounterboreDepth));
            Assert.Equal(40 * 40 * 20 - removed, result[0].Volume(1e-6), 0);
            Assert.True(preset.Matches(hole));
        }

        // A blind hole 10 x 10 deep with the default 118° drill tip: the tool's tip cone reports its full opening angle
        // (the half angle 59° made it), and the cut removes the bore and the cone of height 5 / tan(59°).
        [Fact]
        public void BlindHoleWithDrillTipRemovesBoreAndTip()
        {
            var hole = new HoleDefinition { Diameter = 10, Depth = 10 };
            Solid box = Box();
            Solid tool = HoleGeometry.MakeTool(hole, HoleLocation.Create(new GeoPoint(20, 20, 20), -GeoVector.ZAxis), box.GetBoundingCube());
            Assert.All(tool.Faces.Select(f => f.Surface).OfType<ConicalSurface>(), cone => Assert.Equal(118, cone.OpeningAngle.Degree, 9));
            Solid[] result = Solid.Subtract(box, tool);
            Assert.Single(result);
            Assert.Equal(40 * 40 * 20 - Math.PI * 25 * (10 + 5 / Math.Tan(59 * Math.PI / 180) / 3), result[0].Volume(1e-6), 4);
        }

        // Two countersunk through holes 6 with a 90° countersink of 12 in the top of a box 100 x 60 x 20: the rim of the tool's
        // cone lies in the entry face. Where that rim is the traced cone/plane curve (not the tool cylinder's circle), the
        // entry face's area is integrated along a spline of many knots.
        [Fact]
        public void CountersunkHoleWhoseRimLiesInTheEntryFaceIsCut()
        {
            var hole = new HoleDefinition { Diameter = 6, Through = true, Entry = HoleEntry.CounterBore, EntryDiameter = 12, EntryAngle = 90 };
            Solid result = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 20 * GeoVector.ZAxis);
            GeoPoint[] centers = { new GeoPoint(37.07, 21.377, 20), new GeoPoint(76.954, 41.174, 20) };
            foreach (GeoPoint center in centers)
            {
                Solid tool = HoleGeometry.MakeTool(hole, HoleLocation.Create(center, -GeoVector.ZAxis), result.GetBoundingCube());
                Solid[] cut = Solid.Subtract(result, tool);
                Assert.Single(cut);
                result = cut[0];
            }
            // each hole: the countersink's cone 3 deep (r 6 to 3) and the bore 17 deep, 216π
            Assert.Equal(120000 - centers.Length * 216 * Math.PI, result.Volume(1e-6), 3);
        }

        // Six M8 holes on a pitch circle of 30 around the centre of the top face, and a 2 x 3 grid.
        [Fact]
        public void PresetExpandsToCircularAndRectangularPositions()
        {
            var preset = BoltHolePreset.All.First(p => p.Size == "M8");
            var location = HoleLocation.Create(new GeoPoint(20, 20, 20), -GeoVector.ZAxis);
            GeoVector x = location.Reference, y = location.Axis ^ x;
            GeoPoint[] circle = HoleGeometry.Circular(location.Position, x, y, 30, 6, 0, 360);
            Assert.Equal(6, circle.Length);
            Assert.All(circle, p => Assert.Equal(15, p.Distance(location.Position), 9));
            Assert.Equal(15, circle[0].Distance(circle[1]), 9);
            GeoPoint[] grid = HoleGeometry.Rectangular(new GeoPoint(5, 5, 20), GeoVector.XAxis, GeoVector.YAxis, 2, 3, 30, 15);
            Assert.Equal(new GeoPoint(35, 5, 20), grid[1]);
            Assert.Equal(new GeoPoint(5, 35, 20), grid[4]);
            Assert.Throws<ArgumentException>(() => HoleGeometry.Circular(location.Position, x, y, 30, 2, 0, 0));
            var hole = new HoleDefinition { Diameter = preset.Diameter, Through = true };
            Assert.True(preset.Matches(hole));
        }
    }
}
