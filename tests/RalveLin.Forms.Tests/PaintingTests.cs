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

        /// <summary>A project whose current layer WALLS is dashed (破線), the line pattern chosen "by layer" (as the layer bar sets it).</summary>
        private static Project WithDashedLayer(out Layer walls)
        {
            Project project = Project.CreateSimpleProject();
            walls = project.LayerList.CreateOrFind("WALLS");
            walls.LinePattern = project.LinePatternList.Find("破線");
            project.LayerList.Current = walls;
            project.LinePatternList.CurrentByLayer = true;
            project.LineWidthList.CurrentByLayer = true;
            return project;
        }

        /// <summary>The model of the project seen from the top at one pixel per mm, the origin in the middle of 200 x 200 pixels.</summary>
        private static Bitmap PaintAtScale1(Project project)
        {
            ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), new Projection(Projection.StandardProjection.FromTop)));
            return PaintToOpenGL.PaintToBitmap(view, 200, 200, 1.0, 1.0, Color.White, 0.0, 0.0, 0.0, 0.0, false, 0.0, 0.25);
        }

        /// <summary>The gaps between the dashes along <paramref name="ink"/> sampled at 720 places.</summary>
        private static int Gaps(Func<int, bool> ink) => Enumerable.Range(0, 720).Count(i => ink(i) && !ink(i + 1));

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

        [Fact]
        public void ABoxWhoseColourIsByLayerIsPaintedInItsLayersColour()
        {
            Project project = Project.CreateSimpleProject();
            Layer prof = project.LayerList.CreateOrFind("PROF");
            prof.ColorDef = new ColorDef("blue", Color.Blue);
            project.LayerList.Current = prof;
            project.ColorList.CurrentByLayer = true;
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 100 * GeoVector.YAxis, 100 * GeoVector.ZAxis);
            project.SetDefaults(box);
            project.GetActiveModel().Add(box);
            ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), new Projection(Projection.StandardProjection.FromTop)));

            Color middle = PaintToOpenGL.PaintToBitmap(view, 200, 200, 1.0, 0.0, Color.White, 0.0, 0.0, 0.0, 0.0, false, 0.0, 0.25).GetPixel(100, 100);
            Assert.True(middle.B > 200 && middle.R < 60 && middle.G < 60, middle.ToString());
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
        public void ATextOfADrawingPrintedInDraftingQualityIsFilledAtItsSizeBesideItsLine()
        {
            // an "H" 10 high at the origin and a line 100 long at y -20, printed as a planar drawing is (wireframe) at one
            // pixel per mm: the middle of the model's extent (0, -5) in the middle of 200 x 200 pixels
            Project project = Project.CreateSimpleProject();
            Text text = Text.Construct();
            text.TextSize = 10;
            text.TextString = "H";
            project.GetActiveModel().Add(text);
            project.GetActiveModel().Add(Line.MakeLine(new GeoPoint(-50, -20, 0), new GeoPoint(50, -20, 0)));
            ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), new Projection(Projection.StandardProjection.FromTop)));
            Bitmap page = new Bitmap(200, 200);
            new Controls.PrintToGDI(page).PrintToBitmap(project.GetActiveModel(), view.CreatePreviewProjection(new Rectangle(0, 0, 200, 200), -1.05, 1.0, 0, 0, false), null, false, true);

            bool Ink(int x, int y) => page.GetPixel(x, y).GetBrightness() < 0.6;
            // the H's left stem: inked from the baseline (row 95) 10 rows up, filled across its width
            int rows = Enumerable.Range(75, 30).Count(y => Enumerable.Range(100, 3).Any(x => Ink(x, y)));
            Assert.InRange(rows, 9, 11);
            Assert.InRange(Enumerable.Range(0, 200).Count(x => Ink(x, 115)), 99, 102);
        }

        [Fact]
        public void TheArrowheadsOfADimensionAndASolidHatchOfADrawingArePrintedFilled()
        {
            // a dimension of (0,0)-(40,0) with its line at y -10 and a red solid hatch over 0..40 x 10..30, printed as a
            // planar drawing is (wireframe) at 10 pixels per mm: x 0 at pixel 100, y 0 at row 300
            Project project = Project.CreateSimpleProject();
            Dimension dimension = Dimension.Construct();
            dimension.DimType = Dimension.EDimType.Linear;
            dimension.Normal = GeoVector.ZAxis;
            dimension.DimLineDirection = GeoVector.XAxis;
            dimension.DimLineRef = new GeoPoint(20, -10, 0);
            dimension.AddPoint(GeoPoint.Origin);
            dimension.AddPoint(new GeoPoint(40, 0, 0));
            project.SetDefaults(dimension);
            Hatch hatch = Hatch.Construct();
            hatch.Plane = Plane.XYPlane;
            hatch.CompoundShape = new Shapes.CompoundShape(new Shapes.SimpleShape(Shapes.Border.MakeRectangle(new BoundingRect(0, 10, 40, 30))));
            hatch.HatchStyle = project.HatchStyleList.Current;
            hatch.ColorDef = new ColorDef("red", Color.Red);
            project.GetActiveModel().Add(dimension);
            project.GetActiveModel().Add(hatch);
            Projection projection = new Projection(Projection.StandardProjection.FromTop);
            projection.SetPlacement(10, 100, 300);
            Bitmap page = new Bitmap(600, 600);
            new Controls.PrintToGDI(page).PrintToBitmap(project.GetActiveModel(), projection, null, false, true);

            // the left arrowhead (tip at x 0, 2.5 mm long, 1.67 mm wide): inked 2 rows under the line, 1.5 mm from the tip
            Assert.True(page.GetPixel(115, 402).GetBrightness() < 0.6, page.GetPixel(115, 402).ToString());
            Color middle = page.GetPixel(300, 100);
            Assert.True(middle.R > 200 && middle.G < 60 && middle.B < 60, middle.ToString());
        }

        [Fact]
        public void EveryCharacterOfATextInASynthesisedBoldFaceIsDrawn()
        {
            // IPAGothic has no bold face: the system emboldens its outlines, and the one of "ス" crosses itself
            Text text = Text.Construct();
            text.Set(10 * GeoVector.XAxis, 10 * GeoVector.YAxis, GeoPoint.Origin, "IPAGothic", "テキスト", FontStyle.Bold, Text.AlignMode.Baseline, Text.LineAlignMode.Left);
            Project project = Project.CreateSimpleProject();
            project.GetActiveModel().Add(text);

            Bitmap painted = PaintAtScale1(project);
            // four characters of about 14 pixels: no gap of a character's width between the first and the last ink
            int[] inked = Enumerable.Range(0, 200).Where(x => Enumerable.Range(0, 200).Any(y => painted.GetPixel(x, y).GetBrightness() < 0.6)).ToArray();
            Assert.InRange(inked.Last() - inked.First(), 50, 60);
            Assert.True(inked.Zip(inked.Skip(1), (a, b) => b - a).Max() < 7);
        }

        [Fact]
        public void ACircleDrawnWithTheByLayerPatternOnADashedLayerIsDashedAndSolidWhenTheLayerIsMadeSolid()
        {
            Project project = WithDashedLayer(out Layer walls);
            Ellipse circle = Ellipse.Construct();
            circle.SetCirclePlaneCenterRadius(Plane.XYPlane, GeoPoint.Origin, 70);
            project.SetDefaults(circle);
            project.GetActiveModel().Add(circle);
            // ink on the circle (radius 70 pixels about the middle) at the 720 places around it
            Func<int, bool> OnCircle(Bitmap painted) => i => Enumerable.Range(69, 3).Any(r => painted.GetPixel(
                (int)Math.Round(100 + r * Math.Cos(i * Math.PI / 360)), (int)Math.Round(100 - r * Math.Sin(i * Math.PI / 360))).GetBrightness() < 0.9);

            Assert.InRange(Gaps(OnCircle(PaintAtScale1(project))), 15, 30);
            walls.LinePattern = project.LinePatternList.Find("細線");
            Assert.Equal(0, Gaps(OnCircle(PaintAtScale1(project))));
        }

        [Fact]
        public void ALineDrawnWithTheByLayerPatternOnADashedLayerIsStillDashedAfterSaveAndOpen()
        {
            Project project = WithDashedLayer(out _);
            Line line = Line.MakeLine(new GeoPoint(-90, 0, 0), new GeoPoint(90, 0, 0));
            project.SetDefaults(line);
            project.GetActiveModel().Add(line);
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName() + ".jdc");
            try
            {
                Assert.True(project.WriteToFile(file));
                Project read = Project.ReadFromFile(file);
                Bitmap painted = PaintAtScale1(read);

                Assert.True(LineWidth.IsByLayer(((Line)read.GetActiveModel()[0]).LineWidth));

                // the line along the middle row, from x 10 to 190: 180 pixels of dashes (16 pixels) and gaps (4 pixels) on screen
                Assert.InRange(Gaps(i => painted.GetPixel(10 + i / 4, 100).GetBrightness() < 0.9), 7, 10);
            }
            finally { System.IO.File.Delete(file); }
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

        [Fact]
        public void ASheetPrintsTheArrowheadsOfADimensionInItsViewFilledAndThoseOfAnExplodedOneOpen()
        {
            // a dimension of (0,0)-(40,0) with its line at y -10 in the top view (hidden lines, scale 4): model (0,0) at paper (20, 50);
            // 4 pixels per mm, the left arrowhead's tip at pixel (80, 360), 10 mm long, 6.7 mm wide: 4 rows under the line, 6 mm from the tip
            Assert.True(ArrowheadInk(false).GetBrightness() < 0.6);
            // exploded (its parts put into the model, as the Explode command does), the arrowheads stay open, as the model shows them
            Assert.True(ArrowheadInk(true).GetBrightness() > 0.6);

            static Color ArrowheadInk(bool exploded)
            {
                Project project = Project.CreateSimpleProject();
                Dimension dimension = Dimension.Construct();
                dimension.DimType = Dimension.EDimType.Linear;
                dimension.Normal = GeoVector.ZAxis;
                dimension.DimLineDirection = GeoVector.XAxis;
                dimension.DimLineRef = new GeoPoint(20, -10, 0);
                dimension.AddPoint(GeoPoint.Origin);
                dimension.AddPoint(new GeoPoint(40, 0, 0));
                project.SetDefaults(dimension);
                if (exploded) project.GetActiveModel().Add(dimension.Decompose());
                else project.GetActiveModel().Add(dimension);
                Layout layout = new Layout(project) { PaperWidth = 200, PaperHeight = 100 };
                Projection top = new Projection(Projection.StandardProjection.FromTop) { Display = Projection.DisplayMode.HiddenLines };
                top.SetPlacement(4.0, 20, 50);
                layout.AddPatchAndGet(project.GetActiveModel(), top, Shapes.Border.MakeRectangle(0, 200, 0, 100), null);
                return new LayoutView(layout, project).CreatePreviewBitmap(800, 400).GetPixel(104, 364);
            }
        }

        [Fact]
        public void ALabelOnTheTopFaceOfABoxIsPaintedOnItAtItsPlaceAndSize()
        {
            // a box 100 x 60 x 40 seen from the top at 2 pixels per mm (its top face fills 200 x 120 pixels), the label
            // "ABC" in red, 60 x 30 with its centre at (50, 30, 40): nothing red outside the pixels 40..160 x 70..130; the
            // label "SIDE" on the front face is seen edge-on
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 40 * GeoVector.ZAxis);
            Face top = box.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0.0).Zmin > 39);
            Face front = box.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0.0).Ymax < 1);
            SurfaceLabel.Apply(top, SurfaceLabel.Create(top, new GeoPoint(50, 30, 40), 60, 30, 0, "ABC", null, "Yu Gothic", Color.Red.ToArgb()), "add");
            SurfaceLabel.Apply(front, SurfaceLabel.Create(front, new GeoPoint(50, 0, 20), 40, 20, 0, "SIDE", null, "Yu Gothic", Color.Red.ToArgb()), "add");

            Bitmap painted = Paint(box);

            bool Red(int x, int y) { Color c = painted.GetPixel(x, y); return c.R > 150 && c.G < 100 && c.B < 100; }
            int[] red = Enumerable.Range(0, 200).SelectMany(x => Enumerable.Range(0, 200).Where(y => Red(x, y)).Select(y => x * 1000 + y)).ToArray();
            Assert.True(red.Length > 500, red.Length.ToString());
            Assert.All(red, p => Assert.True(p / 1000 >= 40 && p / 1000 <= 160 && p % 1000 >= 70 && p % 1000 <= 130, p.ToString()));
        }

        [Fact]
        public void ARedPictureOnTheSideOfACylinderSeenFromAboveIsNotCoveredByTheLongTrianglesOfItsFace()
        {
            // a red picture 20 x 20 on the front of a cylinder r20 h50 low on its side, seen from the front and above: the
            // face's triangles run the whole height, their middles lie nearer to the eye than much of the picture
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".png");
            using (Bitmap image = new Bitmap(8, 8))
            {
                using (Graphics g = Graphics.FromImage(image)) g.Clear(Color.Red);
                image.Save(file);
            }
            Solid cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 20 * GeoVector.XAxis, 50 * GeoVector.ZAxis);
            Face front = cylinder.Shells[0].Faces.Single(f => f.Surface is CylindricalSurface && f.GetExtent(0.0).Ymin < -19);
            try { SurfaceLabel.Apply(front, SurfaceLabel.Create(front, new GeoPoint(0, -20, 15), 20, 20, 0, null, file), "add"); }
            finally { System.IO.File.Delete(file); }

            Bitmap painted = (Bitmap)PaintToOpenGL.PaintToBitmap(new GeoObjectList(cylinder), new GeoVector(0, 1, -1), 200, 200, Color.White);

            bool Red(int x, int y) { Color c = painted.GetPixel(x, y); return c.R > 200 && c.G < 60 && c.B < 60; }
            int[] xs = Enumerable.Range(0, 200).Where(x => Enumerable.Range(0, 200).Any(y => Red(x, y))).ToArray();
            int[] ys = Enumerable.Range(0, 200).Where(y => xs.Any(x => Red(x, y))).ToArray();
            // the inner half of the picture's place is red but for the hairlines where its triangles meet (stripes of the face
            // over it left little more than half of it red)
            int w = xs.Last() - xs.First(), h = ys.Last() - ys.First();
            int red = Enumerable.Range(xs.First() + w / 4, w / 2).Sum(x => Enumerable.Range(ys.First() + h / 4, h / 2).Count(y => Red(x, y)));
            Assert.True(w > 10 && h > 10 && red > 0.75 * (w / 2) * (h / 2), w + " x " + h + ": " + red);
        }
    }
}
