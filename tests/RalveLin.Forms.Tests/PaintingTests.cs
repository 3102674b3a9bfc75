using System.Drawing;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Forms;
using Line = RalveLin.GeoObject.Line;

namespace RalveLin.Forms.Tests
{
    /// <summary>What the objects of a drawing look like when the program paints its model view into a bitmap (seen from the top).</summary>
    public class PaintingTests
    {
        private static Bitmap Paint(params IGeoObject[] objects)
        {
            Project project = Project.CreateSimpleProject();
            foreach (IGeoObject go in objects) project.GetActiveModel().Add(go);
            ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), new Projection(Projection.StandardProjection.FromTop)));
            return PaintToOpenGL.PaintToBitmap(view, 200, 200, 1.0, 0.0, Color.White, 0.0, 0.0, 0.0, 0.0, false, 0.0, 0.25);
        }

        [Fact]
        public void APictureShowsItsImage()
        {
            Bitmap image = new Bitmap(16, 12);
            using (Graphics g = Graphics.FromImage(image)) g.Clear(Color.Red);
            Picture picture = Picture.Construct();
            picture.Set(image, GeoPoint.Origin, 40 * GeoVector.XAxis, 30 * GeoVector.YAxis);

            Bitmap painted = Paint(picture);

            Assert.Equal(Color.Red.ToArgb(), painted.GetPixel(100, 100).ToArgb());
        }

        [Fact]
        public void AnObjectWithoutColourIsNotPaintedInTheColourOfTheObjectBefore()
        {
            Line red = Line.MakeLine(new GeoPoint(0, 40, 0), new GeoPoint(100, 40, 0));
            red.ColorDef = new ColorDef("red", Color.Red);
            Line uncoloured = Line.MakeLine(GeoPoint.Origin, new GeoPoint(100, 0, 0));

            Bitmap painted = Paint(red, uncoloured);

            // the lower line (y 0) is the bottom row with ink: painted in the foreground colour of the white view
            int bottom = Enumerable.Range(0, 200).Last(y => painted.GetPixel(100, y).ToArgb() != Color.White.ToArgb());
            Color ink = painted.GetPixel(100, bottom);
            Assert.True(ink.R < 128 && ink.G < 128 && ink.B < 128, ink.ToString());
        }

        [Fact]
        public void ASolidIsPaintedInTheColourGivenToItAndUndoGivesTheOldOneBack()
        {
            Project project = Project.CreateSimpleProject();
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 100 * GeoVector.YAxis, 100 * GeoVector.ZAxis);
            box.ColorDef = new ColorDef("blue", Color.Blue);
            project.GetActiveModel().Add(box);
            ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), new Projection(Projection.StandardProjection.FromTop)));
            Color Middle() => PaintToOpenGL.PaintToBitmap(view, 200, 200, 1.0, 0.0, Color.White, 0.0, 0.0, 0.0, 0.0, false, 0.0, 0.25).GetPixel(100, 100);
            using (project.Undo.UndoFrame) box.ColorDef = new ColorDef("red", Color.Red);

            Color red = Middle();
            Assert.True(red.R > 200 && red.G < 60 && red.B < 60, red.ToString());
            project.Undo.UndoLastStep();
            Color blue = Middle();
            Assert.True(blue.B > 200 && blue.R < 60 && blue.G < 60, blue.ToString());
        }

        // the centre-line pattern (a long dash, a gap, a dot, a gap) on a line painted as a polygon of several steps shorter
        // than the dash: the gaps show between its ends
        [Fact]
        public void ADashDotLineShowsItsGapsAlsoWhereItsDashIsLongerThanTheStepsOfItsPolygon()
        {
            Line line = Line.MakeLine(GeoPoint.Origin, new GeoPoint(100, 0, 0));
            line.LinePattern = new LinePattern("CENTER", 31.75, 6.35, 6.35, 6.35);

            Bitmap painted = Paint(line);

            int row = Enumerable.Range(0, 200).First(y => painted.GetPixel(100, y).ToArgb() != Color.White.ToArgb());
            int[] inked = Enumerable.Range(0, 200).Where(x => painted.GetPixel(x, row).ToArgb() != Color.White.ToArgb()).ToArray();
            Assert.True(inked.Last() - inked.First() + 1 - inked.Length > 20, string.Join(",", inked));
        }

        [Fact]
        public void TheLinesOfATextLieOneBelowTheOther()
        {
            Text text = Text.Construct();
            text.TextSize = 10;
            text.TextString = "H\nH";

            Bitmap painted = Paint(text);

            // the rows with ink form two bands: the second line under the first, not beside it
            bool[] inked = Enumerable.Range(0, 200).Select(y => Enumerable.Range(0, 200).Any(x => painted.GetPixel(x, y).ToArgb() != Color.White.ToArgb())).ToArray();
            int bands = Enumerable.Range(0, 200).Count(y => inked[y] && (y == 0 || !inked[y - 1]));
            Assert.Equal(2, bands);
        }

        [Fact]
        public void ASheetShowsAHiddenLineViewAsItsExportDoesWithTheHolesOutlineAndWithoutItsSeam()
        {
            // the right view (hidden lines, scale 1) of a box with a hole along Z, its centre at paper (100, 50)
            Project project = Project.CreateSimpleProject();
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
            project.GetActiveModel().Add(box.Subtract(Make3D.MakeCylinder(new GeoPoint(50, 30, -10), 10 * GeoVector.XAxis, 60 * GeoVector.ZAxis)).Single());
            Layout layout = new Layout(project) { PaperWidth = 200, PaperHeight = 100 };
            Projection right = new Projection(Projection.StandardProjection.FromRight) { Display = Projection.DisplayMode.HiddenLines };
            GeoPoint2D centre = right.ProjectUnscaled(new GeoPoint(50, 30, 20));
            right.SetPlacement(1.0, 100 - centre.x, 50 - centre.y);
            layout.AddPatchAndGet(project.GetActiveModel(), right, Shapes.Border.MakeRectangle(60, 140, 20, 80), null);

            Bitmap sheet = new LayoutView(layout, project).CreatePreviewBitmap(400, 200);

            // 2 pixels per mm, the row of paper y 50: the hole's outline at paper x 90 and 110, its seam (model y 30) at 100
            bool Ink(int x) => Enumerable.Range(2 * x - 1, 3).Any(px => sheet.GetPixel(px, 100).GetBrightness() < 0.5);
            Assert.True(Ink(90) && Ink(110));
            Assert.False(Ink(100));
        }
    }
}
