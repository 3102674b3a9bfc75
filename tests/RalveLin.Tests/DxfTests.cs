/*
 * Checks DXF reading and writing end to end. Each test either builds a project in memory and
 * writes it to a temporary file, or writes DXF text by hand as group codes and values on
 * alternating lines. It then reads the file back through Project.ReadFromFile and inspects the
 * objects of the active model. The font tests depend on the shared global substitute-font setting
 * and on the fonts installed on the machine. Three of them change that setting before reading, and
 * one reloads the settings to start with none chosen. Every test deletes the files it creates in a
 * finally block.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using RalveLin;
using RalveLin.DXF;
using RalveLin.GeoObject;
using RalveLin.SheetMetal;
using RalveLin.Shapes;
using Xunit;

namespace RalveLin.Tests;

public class DxfTests
{
    /// <summary>
    /// A fresh GUID in the name, formatted without hyphens, keeps tests that run in parallel from
    /// writing to the same file.
    /// </summary>
    private static string TempFile(string extension) => System.IO.Path.Combine(System.IO.Path.GetTempPath(), "e17a_" + Guid.NewGuid().ToString("N") + extension);

    /// <summary>
    /// Returns the active model's objects of type T in model order, so index-based checks further
    /// down rely on the reader keeping the file's order.
    /// </summary>
    private static T[] Of<T>(Project project) => project.GetActiveModel().OfType<T>().ToArray();

    // a drawing of lines, an arc, a polyline, a text, a dimension, a hatch and a block, written as the
    // file worker writes it and opened again as the program opens it
    [Fact]
    public void DrawingRoundTripsThroughDxf()
    {
        Project project = Project.CreateSimpleProject();
        Model model = project.GetActiveModel();
        model.Add(GeoObject.Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(100, 0, 0)));
        model.Add(GeoObject.Line.TwoPoints(new GeoPoint(100, 0, 0), new GeoPoint(100, 50, 0)));
        GeoObject.Ellipse arc = GeoObject.Ellipse.Construct();
        // Centre (50,50), radius 20 and angles 0 to π/2 give a quarter arc from (70,50) to
        // (50,70), the points checked after reading.
        arc.SetEllipseArcCenterAxis(new GeoPoint(50, 50, 0), 20 * GeoVector.XAxis, 20 * GeoVector.YAxis, 0, Math.PI / 2);
        model.Add(arc);
        GeoObject.Polyline polyline = GeoObject.Polyline.Construct();
        polyline.SetPoints(new[] { new GeoPoint(0, 10, 0), new GeoPoint(30, 10, 0), new GeoPoint(30, 40, 0) }, false);
        model.Add(polyline);
        Text text = Text.Construct();
        // Direction vectors of length 5 give the text height 5 that is expected back as TextSize.
        text.Set(5 * GeoVector.XAxis, 5 * GeoVector.YAxis, new GeoPoint(10, 60, 0), "Arial", "CyneVia", FontStyle.Regular, Text.AlignMode.Baseline, Text.LineAlignMode.Left);
        model.Add(text);
        Dimension dimension = Dimension.Construct();
        dimension.DimensionStyle = project.DimensionStyleList.Current;
        dimension.DimType = Dimension.EDimType.DimLinear;
        dimension.DimLineDirection = GeoVector.XAxis;
        dimension.AddPoint(new GeoPoint(0, 0, 0));
        dimension.AddPoint(new GeoPoint(100, 0, 0));
        // The dimension line passes through y = -10, below the measured points (0,0) and (100,0),
        // and its y is checked after reading.
        dimension.DimLineRef = new GeoPoint(0, -10, 0);
        model.Add(dimension);
        Hatch hatch = Hatch.Construct();
        hatch.Plane = Plane.XYPlane;
        // The rectangle spans 60..90 in x and 10..40 in y, so its outline encloses 30 × 30 = 900,
        // the area checked after reading.
        hatch.CompoundShape = new CompoundShape(new SimpleShape(Border.MakeRectangle(60, 90, 10, 40)));
        hatch.HatchStyle = new Attribute.HatchStyleSolid { Name = "Solid" };
        model.Add(hatch);
        Block block = Block.Construct();
        block.Name = "Mark";
        block.RefPoint = new GeoPoint(1, 0, 0);
        block.Add(GeoObject.Line.TwoPoints(new GeoPoint(-1, 0, 0), new GeoPoint(1, 0, 0)));
        project.AddBlockDefinition(block);
        // the reference point (1,0) is inserted at (200,100): the line lies on 198..200
        BlockRef reference = BlockRef.Construct(block);
        reference.Insertion = ModOp.Translate(199, 100, 0);
        model.Add(reference);

        string file = TempFile(".dxf");
        try
        {
            project.WriteDetachedFileOutput(file, "dxf", file, Color.White);
            Project read = Project.ReadFromFile(file);

            // Exactly two lines must come back, so neither the polyline, the hatch, the dimension
            // nor the block reference may be read in as extra loose lines.
            Assert.Equal(2, Of<GeoObject.Line>(read).Length);
            GeoObject.Ellipse readArc = Assert.Single(Of<GeoObject.Ellipse>(read));
            Assert.Equal(20, readArc.Radius, 6);
            Assert.True((readArc.StartPoint | new GeoPoint(70, 50, 0)) < 1e-6 && (readArc.EndPoint | new GeoPoint(50, 70, 0)) < 1e-6);
            // Vertices are compared exactly, so the three polyline points must survive the write
            // and read without rounding.
            Assert.Equal(polyline.Vertices, Assert.Single(Of<GeoObject.Polyline>(read)).Vertices);
            Text readText = Assert.Single(Of<Text>(read));
            Assert.Equal("CyneVia", readText.TextString);
            Assert.Equal(5, readText.TextSize, 6);
            Dimension readDimension = Assert.Single(Of<Dimension>(read));
            Assert.Equal(Dimension.EDimType.DimLinear, readDimension.DimType);
            Assert.Equal(new GeoPoint(100, 0, 0), readDimension.GetPoint(1));
            Assert.Equal(-10, readDimension.DimLineRef.y, 6);
            Hatch readHatch = Assert.Single(Of<Hatch>(read));
            // Math.Abs makes the area check hold whichever way round the read outline runs.
            Assert.Equal(900, Math.Abs(readHatch.CompoundShape.SimpleShapes.Single().Outline.Area), 6);
            Assert.IsType<Attribute.HatchStyleSolid>(readHatch.HatchStyle);
            BlockRef readReference = Assert.Single(Of<BlockRef>(read));
            Assert.Equal("Mark", readReference.ReferencedBlock.Name);
            // Applying the read insertion to the read reference point checks the two together: a
            // reader that moved one without the other would miss (200,100).
            Assert.Equal(new GeoPoint(200, 100, 0), readReference.Insertion * readReference.ReferencedBlock.RefPoint);
            // The bounding cube of the reference covers the inserted block line, so its lower x
            // edge is 198.
            Assert.Equal(198, readReference.GetBoundingCube().Xmin, 9);
        }
        finally
        {
            File.Delete(file);
        }
    }

    // the sheet-metal flat pattern in inches: coordinates divided by 25.4 and the unit written as the drawing unit
    [Fact]
    public void FlatPatternInInchesIsWrittenInInches()
    {
        string file = TempFile(".dxf");
        try
        {
            // 254 mm divided by 25.4 is 10 in, so the line must end at (10,0) when read back, and
            // the file's drawing unit must read as inches.
            Assert.True(SheetMetalFlatPattern.Export(new IGeoObject[] { GeoObject.Line.TwoPoints(GeoPoint.Origin, new GeoPoint(254, 0, 0)) }, file, "dxf", Model.Units.Inches));
            Project read = Project.ReadFromFile(file);
            Assert.Equal(Model.Units.Inches, read.GetActiveModel().DisplayLengthUnit);
            Assert.Equal(new GeoPoint(10, 0, 0), Assert.IsType<GeoObject.Line>(read.GetActiveModel().Single()).EndPoint);
        }
        finally
        {
            File.Delete(file);
        }
    }

    // extended data of an object (ExtendedEntityData in its UserData) is written as XDATA and read back
    [Fact]
    public void ExtendedDataRoundTrips()
    {
        Project project = Project.CreateSimpleProject();
        GeoObject.Line line = GeoObject.Line.TwoPoints(GeoPoint.Origin, new GeoPoint(1, 1, 0));
        ExtendedEntityData data = new ExtendedEntityData("CYNEVIA_TEST");
        data.AddString("part 7");
        data.AddInt32(42);
        data.AddPoint(new GeoPoint(1, 2, 3));
        // The writer takes the extended data from the UserData entry "xdata"; the reader stores it
        // under "DXF.XData." followed by the application name.
        line.UserData["xdata"] = data;
        project.GetActiveModel().Add(line);
        string file = TempFile(".dxf");
        try
        {
            new Export().WriteFlatPatternFile(project, file, Model.Units.Millimeters);
            IGeoObject read = Project.ReadFromFile(file).GetActiveModel().Single();
            ExtendedEntityData readData = read.UserData["DXF.XData.CYNEVIA_TEST"] as ExtendedEntityData;
            Assert.NotNull(readData);
            // The first two values come back boxed as a string and an int, so they are compared as
            // objects.
            Assert.Equal(new object[] { "part 7", 42 }, readData.Data.Take(2).Select(p => p.Value).ToArray());
            // A point value comes back as a double array of its three coordinates, not as a
            // GeoPoint.
            Assert.Equal(new[] { 1.0, 2.0, 3.0 }, (double[])readData.Data[2].Value);
        }
        finally
        {
            File.Delete(file);
        }
    }

    // bulges of an LWPOLYLINE (a half circle r25), of an old POLYLINE's VERTEX (-1) and of a hatch boundary come in as true
    // arcs; a SPLINE given by its fit points only as a curve through them
    [Fact]
    public void BulgesAreReadAsTrueArcsAndFitPointSplinesAsCurves()
    {
        string file = TempFile(".dxf");
        // The LWPOLYLINE runs from (0,0) with bulge 1 to (50,0): a half circle on a 50 chord,
        // radius 25, centre (25,0). The positive bulge turns counterclockwise, so its middle is
        // (25,-25). The old POLYLINE does the same at y = 100 with bulge -1, turning clockwise to
        // a middle at (25,125). The hatch boundary repeats bulge 1 at y = 200. The SPLINE gives
        // four fit points and no control points.
        File.WriteAllText(file, "0\nSECTION\n2\nENTITIES\n0\nLWPOLYLINE\n8\n0\n90\n2\n70\n0\n10\n0\n20\n0\n42\n1\n10\n50\n20\n0\n"
            + "0\nPOLYLINE\n8\n0\n66\n1\n70\n0\n0\nVERTEX\n8\n0\n10\n0\n20\n100\n42\n-1\n0\nVERTEX\n8\n0\n10\n50\n20\n100\n0\nSEQEND\n"
            + "0\nHATCH\n8\n0\n2\nSOLID\n70\n1\n91\n1\n92\n3\n72\n1\n73\n1\n93\n2\n10\n0\n20\n200\n42\n1\n10\n50\n20\n200\n42\n0\n97\n0\n75\n0\n76\n1\n98\n0\n"
            + "0\nSPLINE\n8\n0\n70\n8\n71\n3\n11\n0\n21\n400\n11\n20\n21\n420\n11\n40\n21\n400\n11\n60\n21\n420\n0\nENDSEC\n0\nEOF\n");
        try
        {
            IGeoObject[] read = Project.ReadFromFile(file).GetActiveModel().ToArray();
            // Each pair gives the expected centre and curve middle for the LWPOLYLINE and for the
            // old POLYLINE.
            foreach ((IGeoObject path, GeoPoint center, GeoPoint middle) in new[] { (read[0], new GeoPoint(25, 0, 0), new GeoPoint(25, -25, 0)), (read[1], new GeoPoint(25, 100, 0), new GeoPoint(25, 125, 0)) })
            {
                // Each bulged polyline must come in as a path holding one true elliptic arc, not
                // as a run of straight pieces.
                GeoObject.Ellipse arc = Assert.IsType<GeoObject.Ellipse>(Assert.Single(Assert.IsType<GeoObject.Path>(path).Curves));
                Assert.True(arc.IsCircle);
                Assert.Equal(25, arc.Radius, 9);
                Assert.Equal(0, arc.Center | center, 9);
                // PointAt(0.5) is the middle of the arc's parameter range, which tells a clockwise
                // half circle from a counterclockwise one on the same chord.
                Assert.Equal(0, arc.PointAt(0.5) | middle, 9);
            }
            // The closed two-vertex hatch boundary has one bulged segment, which must be the only
            // Arc2D of its outline.
            Curve2D.Arc2D boundary = Assert.Single(Assert.IsType<Hatch>(read[2]).CompoundShape.SimpleShapes.Single().Outline.Segments.OfType<Curve2D.Arc2D>());
            Assert.Equal(25, boundary.Radius, 9);
            Assert.Equal(0, boundary.Center | new GeoPoint2D(25, 200), 9);
            BSpline spline = Assert.IsType<BSpline>(read[3]);
            // A distance of zero to every fit point shows that the curve was built to pass through
            // the points, not to use them as control points.
            Assert.All(new[] { new GeoPoint(0, 400, 0), new GeoPoint(20, 420, 0), new GeoPoint(40, 400, 0), new GeoPoint(60, 420, 0) }, p => Assert.Equal(0, ((ICurve)spline).DistanceTo(p), 6));
        }
        finally
        {
            File.Delete(file);
        }
    }

    // an Aligned (72 = 3) and a Fit (72 = 5) text run from the first point to the second; an MText loses its underline,
    // overline and strike-through switches and keeps a stacked fraction as its text
    [Fact]
    public void AlignedAndFitTextsRunBetweenTheirPointsAndMTextSwitchesAreDropped()
    {
        string file = TempFile(".dxf");
        // Both TEXT entities have a first point at x = 0 and a second at x = 50 on the same
        // baseline; 72 = 3 is Aligned and 72 = 5 is Fit. The MTEXT mixes a font group, a paragraph
        // break, underline, overline and strike-through switches and a stacked fraction.
        File.WriteAllText(file, "0\nSECTION\n2\nENTITIES\n0\nTEXT\n8\n0\n10\n0\n20\n320\n40\n5\n1\nAligned\n72\n3\n11\n50\n21\n320\n"
            + "0\nTEXT\n8\n0\n10\n0\n20\n340\n40\n5\n1\nFit\n72\n5\n11\n50\n21\n340\n"
            + "0\nMTEXT\n8\n0\n10\n0\n20\n450\n40\n5\n71\n1\n1\n{\\fArial|b1;Bold} text\\Pline2 \\Lunder\\l \\Oover\\o \\Kout\\k x\\S1/2;\n0\nENDSEC\n0\nEOF\n");
        try
        {
            Text[] texts = Of<Text>(Project.ReadFromFile(file));
            // The aligned text's height is expected to follow its stretched line direction, while
            // the fit text keeps its given height of 5.
            foreach ((Text text, double y, double height) in new[] { (texts[0], 320.0, texts[0].LineDirection.Length), (texts[1], 340.0, 5.0) })
            {
                Assert.Equal(0, text.Location | new GeoPoint(0, y, 0), 9);
                // The second corner of the text box is the end of the baseline, so it must lie at
                // the second point, x = 50.
                Assert.Equal(50, text.FourPoints[1].x, 9);
                Assert.Equal(height, text.TextSize, 9);
            }
            // The font group keeps only its "Bold" text, \P turns into a line break, the \L \l, \O
            // \o and \K \k pairs vanish, and \S1/2; leaves "1/2".
            Assert.Equal("Bold text\nline2 under over out x1/2", texts[2].TextString);
        }
        finally
        {
            File.Delete(file);
        }
    }

    [Fact]
    public void MalformedDxfIsRefused()
    {
        string file = TempFile(".dxf");
        // After ENTITIES the value "LINE" stands where a numeric group code must come, and the
        // reader must fail on it.
        File.WriteAllText(file, "0\nSECTION\n2\nENTITIES\nLINE\n8\n");
        try
        {
            InvalidDataException error = Assert.Throws<InvalidDataException>(() => Project.ReadFromFile(file));
            Assert.Contains("is not a group code", error.Message);
        }
        finally
        {
            File.Delete(file);
        }
    }

    [Fact]
    public void DwgIsRefusedWithItsMessage()
    {
        string file = TempFile(".dwg");
        // The file holds only six bytes under a .dwg name, enough for the reader to classify it as
        // DWG without parsing a drawing.
        File.WriteAllBytes(file, new byte[] { 0x41, 0x43, 0x31, 0x30, 0x31, 0x38 });
        try
        {
            NotSupportedException read = Assert.Throws<NotSupportedException>(() => Project.ReadFromFile(file));
            Assert.Contains("DWG", read.Message);
            NotSupportedException write = Assert.Throws<NotSupportedException>(() => Project.CreateSimpleProject().WriteDetachedFileOutput(file, "dwg", file, Color.White));
            // Reading and writing DWG must fail with the same message.
            Assert.Equal(read.Message, write.Message);
        }
        finally
        {
            File.Delete(file);
        }
    }
    // the 全般 page offers DXF/DWG の代替フォント among the installed fonts; a DXF text whose style
    // names a font that is not installed opens in the font chosen there, one whose style names an installed font keeps it
    [Fact]
    public void A_dxf_text_whose_style_font_is_not_installed_opens_in_the_substitute_font_of_the_settings()
    {
        // Finds the substitute-font choice on the global settings page by its label; Single fails
        // if the label is missing or appears twice.
        UserInterface.MultipleChoiceProperty setting = Assert.IsAssignableFrom<UserInterface.MultipleChoiceProperty>(
            Settings.GlobalSettings.GetShowProperties().Single(entry => entry.Label == "DXF/DWG の代替フォント"));
        string installed = setting.Choices.First(), chosen = setting.Choices.Last();
        // Makes the last choice the substitute font, so a text that falls back to it can be told
        // apart from one in the installed first choice.
        setting.EndEdit(false, true, chosen);
        string file = TempFile(".dxf");
        // Style A names a font file that does not exist and style B names the installed family
        // with a .ttf suffix; the texts pick their style by group 7.
        File.WriteAllText(file, "0\nSECTION\n2\nTABLES\n0\nTABLE\n2\nSTYLE\n0\nSTYLE\n2\nA\n3\nnosuchfont.shx\n0\nSTYLE\n2\nB\n3\n" + installed
            + ".ttf\n0\nENDTAB\n0\nENDSEC\n0\nSECTION\n2\nENTITIES\n0\nTEXT\n8\n0\n10\n0\n20\n0\n40\n5\n1\na\n7\nA\n0\nTEXT\n8\n0\n10\n0\n20\n9\n40\n5\n1\nb\n7\nB\n0\nENDSEC\n0\nEOF\n");
        try
        {
            // The texts come back in file order, so "a" of style A must carry the substitute and
            // "b" of style B the installed family.
            Assert.Equal(new[] { chosen, installed }, Of<Text>(Project.ReadFromFile(file)).Select(text => text.Font));
        }
        finally
        {
            File.Delete(file);
        }
    }

    // with no substitute font chosen before, a DXF text whose style names no font opens in the system's sans-serif face
    // where none of the preferred faces is installed, not in the first installed family (a symbol face here)
    [Fact]
    public void With_no_substitute_font_chosen_a_dxf_text_of_a_style_without_a_font_opens_in_the_sans_serif_face()
    {
        // Reloading the global settings drops any substitute font that earlier tests in the same
        // process chose.
        Settings.ReloadGlobalSettings();
        string file = TempFile(".dxf");
        // The style STANDARD has no table entry in this file, so the text's style names no font at
        // all.
        File.WriteAllText(file, "0\nSECTION\n2\nENTITIES\n0\nTEXT\n8\n0\n10\n0\n20\n0\n40\n5\n1\nSUBST abc\n7\nSTANDARD\n0\nENDSEC\n0\nEOF\n");
        try
        {
            Assert.Equal(FontFamily.GenericSansSerif.Name, Assert.Single(Of<Text>(Project.ReadFromFile(file))).Font);
        }
        finally
        {
            File.Delete(file);
        }
    }

    // a DXF style names its font by the file (group 3) and may carry the family in its extended data (ACAD, 1000):
    // an installed file or family opens in that font's family, not in the substitute font
    [Fact]
    public void A_dxf_text_whose_style_names_an_installed_font_file_opens_in_its_family()
    {
        UserInterface.MultipleChoiceProperty setting = Assert.IsAssignableFrom<UserInterface.MultipleChoiceProperty>(
            Settings.GlobalSettings.GetShowProperties().Single(entry => entry.Label == "DXF/DWG の代替フォント"));
        // The substitute is set outside the families the styles name, so the expected families can
        // only come from the styles.
        setting.EndEdit(false, true, setting.Choices.First(name => !name.StartsWith("DejaVu")));
        string file = TempFile(".dxf");
        // Style A names a font file only. Style B names a file that is not expected to exist, but
        // its extended data (1001 application, 1000 string) carries a family name, which must win.
        File.WriteAllText(file, "0\nSECTION\n2\nTABLES\n0\nTABLE\n2\nSTYLE\n0\nSTYLE\n2\nA\n3\nDejaVuSerif.ttf\n0\nSTYLE\n2\nB\n3\nmono.ttf\n1001\nACAD\n1000\nDejaVu Sans Mono\n"
            + "0\nENDTAB\n0\nENDSEC\n0\nSECTION\n2\nENTITIES\n0\nTEXT\n8\n0\n10\n0\n20\n0\n40\n5\n1\na\n7\nA\n0\nTEXT\n8\n0\n10\n0\n20\n9\n40\n5\n1\nb\n7\nB\n0\nENDSEC\n0\nEOF\n");
        try
        {
            Assert.Equal(new[] { "DejaVu Serif", "DejaVu Sans Mono" }, Of<Text>(Project.ReadFromFile(file)).Select(text => text.Font));
        }
        finally
        {
            File.Delete(file);
        }
    }

    // a style naming a font file installed in the user's own font folder keeps that font's family
    [Fact]
    public void A_dxf_text_whose_style_names_a_font_file_of_the_users_own_font_folder_opens_in_its_family()
    {
        UserInterface.MultipleChoiceProperty setting = Assert.IsAssignableFrom<UserInterface.MultipleChoiceProperty>(
            Settings.GlobalSettings.GetShowProperties().Single(entry => entry.Label == "DXF/DWG の代替フォント"));
        setting.EndEdit(false, true, setting.Choices.First(name => !name.StartsWith("DejaVu")));
        string folder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "fonts");
        // The font is copied under a random file name, so only the file's contents can identify
        // its family.
        string font = System.IO.Path.Combine(Directory.CreateDirectory(folder).FullName, "e17a_" + Guid.NewGuid().ToString("N") + ".ttf"), file = TempFile(".dxf");
        // Takes the font file from the system font folder at /usr/share/fonts, searched with
        // subfolders; First fails when no such file is installed.
        File.Copy(Directory.EnumerateFiles("/usr/share/fonts", "DejaVuSerif.ttf", SearchOption.AllDirectories).First(), font);
        File.WriteAllText(file, "0\nSECTION\n2\nTABLES\n0\nTABLE\n2\nSTYLE\n0\nSTYLE\n2\nA\n3\n" + System.IO.Path.GetFileName(font)
            + "\n0\nENDTAB\n0\nENDSEC\n0\nSECTION\n2\nENTITIES\n0\nTEXT\n8\n0\n10\n0\n20\n0\n40\n5\n1\na\n7\nA\n0\nENDSEC\n0\nEOF\n");
        try
        {
            Assert.Equal("DejaVu Serif", Assert.Single(Of<Text>(Project.ReadFromFile(file))).Font);
        }
        finally
        {
            File.Delete(file);
            // The copied font is removed as well, so the per-user font folder does not grow with
            // each run.
            File.Delete(font);
        }
    }
}
