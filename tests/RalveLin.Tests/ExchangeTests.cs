/*
 * Checks the exchange formats other than DXF: STEP, STL, OBJ, SAT, SVG, JWW and SXF. Most tests
 * build a solid or drawing, write it with an exporter or WriteDetachedFileOutput, read it back
 * through Project.ReadFromFile and compare volumes, lengths, radii, text heights or text placement
 * within a tolerance. The SXF tests run external converter programs located by SxfWorkerDirectory.
 * One of them checks that a read started on a thread whose synchronization context never runs
 * posted work still finishes. Malformed files are expected to raise InvalidDataException, or
 * XmlException for SVG.
 */
using System;
using System.IO;
using System.Linq;
using RalveLin;
using RalveLin.GeoObject;
using Xunit;

namespace RalveLin.Tests;

public class ExchangeTests
{
    private static string TempFile(string extension) => System.IO.Path.Combine(System.IO.Path.GetTempPath(), "e17b_" + Guid.NewGuid().ToString("N") + extension);

    private static Solid BoxWithHole()
    {
        // The bottom face is the 10 × 10 square with a hole of radius 3 centred at (5,5).
        Face bottom = Face.MakeFace(new PlaneSurface(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis),
            new RalveLin.Shapes.SimpleShape(RalveLin.Shapes.Border.MakeRectangle(0, 10, 0, 10), RalveLin.Shapes.Border.MakeCircle(new GeoPoint2D(5, 5), 3)));
        // Extruding by 10 gives a volume of 1000 − π·3²·10 ≈ 717.26.
        return Make3D.MakePrism(bottom, 10 * GeoVector.ZAxis);
    }

    private static Project ProjectOf(params IGeoObject[] objects)
    {
        Project project = Project.CreateSimpleProject();
        foreach (IGeoObject go in objects) project.GetActiveModel().Add(go);
        return project;
    }

    private static Solid ReadBackSolid(string fileName)
    {
        Project read = Project.ReadFromFile(fileName);
        // Single plus IsType requires the reader to produce exactly one object, a Solid, so faces
        // that were not joined into one solid fail here.
        return Assert.IsType<Solid>(Assert.Single(read.GetActiveModel()));
    }

    [Fact]
    public void StepRoundTripOfBoxWithHoleKeepsTheVolume()
    {
        Solid solid = BoxWithHole();
        string file = TempFile(".stp");
        new ExportStep().WriteToFile(file, ProjectOf(solid));
        Solid read = ReadBackSolid(file);
        // 1000 − 90π is the exact box-with-hole volume, compared to two decimals; the face count
        // must also survive the round trip.
        Assert.Equal(1000.0 - Math.PI * 9.0 * 10.0, read.Volume(1e-6), 2);
        Assert.Equal(solid.Faces.Length, read.Faces.Length);
    }

    [Theory]
    [InlineData("sphere")]
    [InlineData("torus")]
    [InlineData("cone")]
    public void StepRoundTripOfCurvedSolidsKeepsTheVolume(string kind)
    {
        Solid solid = kind switch
        {
            "sphere" => Make3D.MakeSphere(GeoPoint.Origin, 5.0),
            "torus" => Make3D.MakeTorus(GeoPoint.Origin, GeoVector.ZAxis, 6.0, 2.0),
            _ => Make3D.MakeCone(GeoPoint.Origin, GeoVector.XAxis, 8 * GeoVector.ZAxis, 4, 2),
        };
        string file = TempFile(".step");
        new ExportStep().WriteToFile(file, ProjectOf(solid));
        // Each read-back volume is compared with the volume computed for the original solid rather
        // than a formula, to two decimals.
        Assert.Equal(solid.Volume(1e-6), ReadBackSolid(file).Volume(1e-6), 2);
    }

    [Fact]
    public void StepForIfcWritesConesAsBSplines()
    {
        Solid cone = Make3D.MakeCone(GeoPoint.Origin, GeoVector.XAxis, 8 * GeoVector.ZAxis, 4, 2);
        // With IfcCompatibleSurfaces set, the STEP text must avoid conical surfaces and write the
        // cone's sides as B-spline surfaces.
        string text = System.Text.Encoding.UTF8.GetString(new ExportStep { IfcCompatibleSurfaces = true }.WriteToByteArray(ProjectOf(cone)));
        Assert.DoesNotContain("CONICAL_SURFACE", text);
        Assert.Contains("B_SPLINE_SURFACE_WITH_KNOTS", text);
        // Cast lets Assert.Single count the regex matches: the cone must be written as exactly one
        // closed shell.
        Assert.Single(System.Text.RegularExpressions.Regex.Matches(text, "CLOSED_SHELL").Cast<object>());
    }

    [Theory]
    [InlineData(".stl")]
    [InlineData(".stlb")]
    public void StlWrittenFromSolidReadsBackAsClosedSolid(string extension)
    {
        string file = TempFile(extension);
        // Both extensions go through the "stl" format; the 10 × 20 × 30 box must read back as a
        // closed solid of volume 6000.
        ProjectOf(Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 20 * GeoVector.YAxis, 30 * GeoVector.ZAxis))
            .WriteDetachedFileOutput(file, "stl", file, System.Drawing.Color.White);
        Assert.Equal(6000.0, ReadBackSolid(file).Volume(1e-6), 3);
    }

    [Fact]
    public void ObjWrittenFromSolidReadsBack()
    {
        string file = TempFile(".obj");
        ProjectOf(Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 20 * GeoVector.YAxis, 30 * GeoVector.ZAxis))
            .WriteDetachedFileOutput(file, "obj", file, System.Drawing.Color.White);
        // The OBJ writer also writes a material file with the same base name and the .mtl
        // extension.
        Assert.True(File.Exists(System.IO.Path.ChangeExtension(file, ".mtl")));
        Assert.NotEmpty(Project.ReadFromFile(file).GetActiveModel());
    }

    /// <summary>
    /// Each file is broken differently: a STEP point whose parenthesis is never closed, text with
    /// no STEP structure, an STL vertex with two coordinates, a SAT body pointing to a record that
    /// the file lacks, and an OBJ face using vertex 7 of two.
    /// </summary>
    [Theory]
    [InlineData(".stp", "ISO-10303-21;\nHEADER;\nENDSEC;\nDATA;\n#1=CARTESIAN_POINT('',(0.,0.,0.);\nENDSEC;\nEND-ISO-10303-21;\n")]
    [InlineData(".stp", "not a step file")]
    [InlineData(".stl", "solid x\nfacet normal 0 0 1\nouter loop\nvertex 0 0\nendloop\nendfacet\nendsolid x\n")]
    [InlineData(".sat", "400 1 1 0\n@7 CyneVia 4 test @24 Tue Dec 15 00:00:00 2026\n1 1e-06 1e-10\nbody $-1 $7 $-1 $-1 #\n")]
    [InlineData(".obj", "v 0 0 0\nv 1 0 0\nf 1 2 7\n")]
    public void MalformedFileIsRefused(string extension, string content)
    {
        string file = TempFile(extension);
        File.WriteAllText(file, content);
        Assert.Throws<InvalidDataException>(() => Project.ReadFromFile(file));
    }

    [Fact]
    public void MalformedSvgIsRefusedByTheXmlReader()
    {
        string file = TempFile(".svg");
        // The XML is cut off inside an element; the XmlException from the XML reader is expected
        // as it is, not turned into InvalidDataException.
        File.WriteAllText(file, "<svg xmlns=\"http://www.w3.org/2000/svg\"><line");
        Assert.Throws<System.Xml.XmlException>(() => Project.ReadFromFile(file));
    }

    /// <summary>The SXF converter programs built from stubs/SxfNative into out/SxfNative of the repository.</summary>
    private static string SxfWorkerDirectory([System.Runtime.CompilerServices.CallerFilePath] string source = "")
    {
        // Walks up from the test binaries and from this source file's folder, returning the first
        // out/SxfNative folder that holds the p21 reader program.
        foreach (string start in new[] { AppDomain.CurrentDomain.BaseDirectory, System.IO.Path.GetDirectoryName(source) })
            for (DirectoryInfo d = new DirectoryInfo(start); d != null; d = d.Parent)
                if (File.Exists(System.IO.Path.Combine(d.FullName, "out", "SxfNative", "SxfReader_p21.exe"))) return System.IO.Path.Combine(d.FullName, "out", "SxfNative");
        // When neither walk finds the programs, the SxfNative folder beside the test binaries is
        // used.
        return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SxfNative");
    }

    [Theory]
    [InlineData(".p21")]
    [InlineData(".sfc")]
    public void SxfWrittenAndReadBackKeepsTheDrawing(string extension)
    {
        Project project = Project.CreateSimpleProject();
        Ellipse arc = Ellipse.Construct();
        // A quarter arc of radius 3 about (5,5), from angle 0 to π/2, ends at (5,8).
        arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(5, 5, 0), 3, 0, Math.PI / 2);
        Polyline polyline = Polyline.Construct();
        polyline.SetPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(10, 0, 0), new GeoPoint(10, 5, 0) }, true);
        Text text = Text.Construct();
        // The quote and the semicolon also delimit strings and records in SXF files, so this text
        // checks that the writer and reader keep them as text.
        text.TextString = "A'B;C";
        text.Font = "Arial";
        // Directions of length 2 make the text height 2, checked after reading.
        text.SetDirections(2 * GeoVector.XAxis, 2 * GeoVector.YAxis);
        text.Location = new GeoPoint(1, 2, 0);
        foreach (IGeoObject go in new IGeoObject[] { Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(10, 10, 0)), arc, polyline, text }) project.GetActiveModel().Add(go);
        string file = TempFile(extension);
        RalveLin.Sxf.SxfProjectExporter.WriteAsync(file, project, default, SxfWorkerDirectory()).GetAwaiter().GetResult();
        Project read = RalveLin.Sxf.SxfProjectConverter.ToProject(RalveLin.Sxf.SxfNativeReader.ReadAsync(file, default, SxfWorkerDirectory()).GetAwaiter().GetResult());
        IGeoObject[] objects = read.GetActiveModel().ToArray();
        // Objects are looked up by index, so the read must keep the written order: line, arc,
        // polyline, text.
        Assert.Equal(4, objects.Length);
        Ellipse readArc = Assert.IsType<Ellipse>(objects[1]);
        Assert.Equal(arc.EndPoint, readArc.EndPoint, new PointComparer());
        Assert.Equal(3, Assert.IsType<Polyline>(objects[2]).Vertices.Length);
        Text readText = Assert.IsType<Text>(objects[3]);
        Assert.Equal("A'B;C", readText.TextString);
        Assert.Equal(2.0, readText.TextSize, 6);
        Assert.Equal(text.FourPoints[2], readText.FourPoints[2], new PointComparer());
    }

    // a hand-written SXF file with texts "B1".."B9" at (100,100), each with its base point code b_pnt 1..9: the matching
    // corner, edge middle or centre of the text box (1..3 along the bottom, 4..6 the middle, 7..9 the top) lies on the point
    [Theory]
    [InlineData(".p21")]
    [InlineData(".sfc")]
    public void SxfTextIsPlacedByItsBasePoint(string extension)
    {
        // Four records come first: a layer, a colour, a font and a sheet. Texts #201..#209 follow;
        // each refers to #10, #20 and #30 and differs only in its string and base point code b.
        string[] features = new[] { "#10=LAYER_FEATURE('L1',1)", "#20=PRE_DEFINED_COLOUR_FEATURE('black')", "#30=TEXT_FONT_FEATURE('Arial')", "#100=DRAWING_SHEET_FEATURE('S',3,1,0,0)" }
            .Concat(Enumerable.Range(1, 9).Select(b => "#" + (200 + b) + "=TEXT_STRING_FEATURE(10,20,30,'B" + b + "',100.,100.,10.,20.,0.,0.,0.," + b + ",1)")).ToArray();
        string file = TempFile(extension);
        File.WriteAllText(file, "ISO-10303-21;\nHEADER;\nENDSEC;\nDATA;\n" + string.Concat(features.Select(f => extension == ".sfc" ? "/*SXF\n" + f + "\nSXF*/\n" : f + ";\n")) + "ENDSEC;\nEND-ISO-10303-21;\n");
        Project read = RalveLin.Sxf.SxfProjectConverter.ToProject(RalveLin.Sxf.SxfNativeReader.ReadAsync(file, default, SxfWorkerDirectory()).GetAwaiter().GetResult());
        Text[] texts = read.GetActiveModel().OfType<Text>().ToArray();
        Assert.Equal(9, texts.Length);
        for (int b = 0; b < 9; b++)
        {
            GeoPoint[] box = texts[b].FourPoints;
            // For index b (code b+1), b % 3 / 2.0 gives 0, 0.5 or 1 along the bottom edge and the
            // integer b / 3, halved, gives 0, 0.5 or 1 up the side. For b = 7 (code 8) that is
            // half along and fully up: the top middle must lie on (100,100).
            Assert.Equal(new GeoPoint(100, 100, 0), box[0] + b % 3 / 2.0 * (box[1] - box[0]) + b / 3 / 2.0 * (box[3] - box[0]), new PointComparer());
        }
    }

    // Import CAD reads the SXF file picked through its "all files" entry on the window's thread, which serves no posted work
    // while it waits for the read: the read waited for that thread and the program hung; a line written to a .p21 file comes back
    [Fact]
    public void SxfFileIsReadOnAWindowThreadThatWaitsForIt()
    {
        string workers = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SxfNative");
        Directory.CreateDirectory(workers);
        // The programs are copied beside the test binaries when found elsewhere, because this read
        // goes through Project.ReadFromFile and passes no program folder.
        if (SxfWorkerDirectory() != workers) foreach (string f in Directory.GetFiles(SxfWorkerDirectory())) File.Copy(f, System.IO.Path.Combine(workers, System.IO.Path.GetFileName(f)), true);
        Project project = Project.CreateSimpleProject();
        project.GetActiveModel().Add(Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(10, 10, 0)));
        string file = TempFile(".p21");
        RalveLin.Sxf.SxfProjectExporter.WriteAsync(file, project, default, SxfWorkerDirectory()).GetAwaiter().GetResult();
        // LongRunning gives the read its own thread, and BusyWindow on that thread drops
        // everything posted to it.
        System.Threading.Tasks.Task<Project> reading = System.Threading.Tasks.Task.Factory.StartNew(() =>
        {
            System.Threading.SynchronizationContext.SetSynchronizationContext(new BusyWindow());
            return Project.ReadFromFile(file);
        }, System.Threading.Tasks.TaskCreationOptions.LongRunning);
        // If the read waits for work posted to its own thread's context, it never completes and
        // the 60-second wait returns false.
        Assert.True(reading.Wait(TimeSpan.FromSeconds(60)));
        Assert.IsType<Line>(Assert.Single(reading.Result.GetActiveModel().AllObjects));
    }

    /// <summary>The context of a window thread that is busy: what is posted to it is not run.</summary>
    private sealed class BusyWindow : System.Threading.SynchronizationContext
    {
        /// <summary>
        /// Posted callbacks are dropped and never run.
        /// </summary>
        public override void Post(System.Threading.SendOrPostCallback d, object state) { }
    }

    private sealed class PointComparer : System.Collections.Generic.IEqualityComparer<GeoPoint>
    {
        /// <summary>
        /// Points count as equal within 1e-6, so the written and read coordinates may differ by
        /// rounding.
        /// </summary>
        public bool Equals(GeoPoint a, GeoPoint b) => (a | b) < 1e-6;
        /// <summary>
        /// A constant hash sends every comparison to Equals, since a tolerance-based equality has
        /// no hash that matches it.
        /// </summary>
        public int GetHashCode(GeoPoint p) => 0;
    }

    [Fact]
    public void MalformedSxfIsRefusedByTheConverter()
    {
        string file = TempFile(".p21");
        // The LINE_FEATURE record has only two arguments, and the native read itself must throw
        // InvalidDataException.
        File.WriteAllText(file, "ISO-10303-21;\nHEADER;\nENDSEC;\nDATA;\n#1=LINE_FEATURE(1,2);\nENDSEC;\nEND-ISO-10303-21;\n");
        Assert.Throws<InvalidDataException>(() => RalveLin.Sxf.SxfNativeReader.ReadAsync(file, default, SxfWorkerDirectory()).GetAwaiter().GetResult());
    }

    private static Project Drawing()
    {
        Project project = Project.CreateSimpleProject();
        Ellipse circle = Ellipse.Construct();
        circle.SetCirclePlaneCenterRadius(Plane.XYPlane, new GeoPoint(5, 5, 0), 3);
        project.GetActiveModel().Add(Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(10, 10, 0)));
        project.GetActiveModel().Add(circle);
        return project;
    }

    [Theory]
    [InlineData(".jww", "jww")]
    [InlineData(".svg", "svg")]
    public void DrawingWrittenAndReadBackKeepsLineAndCircle(string extension, string format)
    {
        string file = TempFile(extension);
        Drawing().WriteDetachedFileOutput(file, format, file, System.Drawing.Color.White);
        IGeoObject[] read = Project.ReadFromFile(file).GetActiveModel().ToArray();
        Line line = Assert.IsType<Line>(Assert.Single(read, go => go is Line));
        // The line from (0,0) to (10,10) has length 10√2 ≈ 14.1421.
        Assert.Equal(10 * Math.Sqrt(2), line.Length, 6);
        Ellipse circle = Assert.IsType<Ellipse>(Assert.Single(read, go => go is Ellipse));
        Assert.Equal(3.0, circle.Radius, 6);
    }

    [Theory]
    [InlineData(".jww", "jww")]
    [InlineData(".svg", "svg")]
    public void TextsWrittenAndReadBackKeepTheirHeights(string extension, string format)
    {
        Project project = Project.CreateSimpleProject();
        foreach (double height in new[] { 2.5, 7.0 })
        {
            Text text = Text.Construct();
            text.Font = "Arial";
            text.TextString = "H" + height;
            text.SetDirections(height * GeoVector.XAxis, height * GeoVector.YAxis);
            // Placing each text 4 × height up (10 and 28) keeps the two texts apart.
            text.Location = new GeoPoint(0, 4 * height, 0);
            project.GetActiveModel().Add(text);
        }
        string file = TempFile(extension);
        project.WriteDetachedFileOutput(file, format, file, System.Drawing.Color.White);
        // Heights are rounded to six digits and sorted, so the check does not depend on the read
        // order or tiny rounding.
        Assert.Equal(new[] { 2.5, 7.0 }, Project.ReadFromFile(file).GetActiveModel().OfType<Text>().Select(t => Math.Round(t.TextSize, 6)).OrderBy(h => h));
    }

    [Fact]
    public void SvgShapeWithFillNoneGetsNoHatch()
    {
        string file = TempFile(".svg");
        // Only the second rectangle is filled, so exactly one hatch may come back.
        File.WriteAllText(file, "<svg xmlns=\"http://www.w3.org/2000/svg\"><rect width=\"10\" height=\"10\" fill=\"none\" stroke=\"black\"/><rect x=\"20\" width=\"10\" height=\"10\" fill=\"red\"/></svg>");
        Assert.Single(Project.ReadFromFile(file).GetActiveModel().OfType<Hatch>());
    }

    [Fact]
    public void SvgSymbolIsDrawnOnlyWhereItIsUsed()
    {
        string file = TempFile(".svg");
        File.WriteAllText(file, "<svg xmlns=\"http://www.w3.org/2000/svg\" xmlns:xlink=\"http://www.w3.org/1999/xlink\"><symbol id=\"s\"><rect width=\"10\" height=\"10\" fill=\"none\" stroke=\"black\"/></symbol><use xlink:href=\"#s\" x=\"20\"/></svg>");
        // The symbol's rectangle sits at the origin and is used at x = 20, so a single object with
        // Xmin above 1 shows the definition itself is not drawn.
        Assert.True(Assert.Single(Project.ReadFromFile(file).GetActiveModel()).GetBoundingCube().Xmin > 1.0);
    }

    // a group of one line from (10, 10) to (20, 10) with its reference point at (10, 10)
    [Fact]
    public void JwwGroupWithAReferencePointKeepsItsPlace()
    {
        Block group = Block.Construct();
        group.Add(Line.TwoPoints(new GeoPoint(10, 10, 0), new GeoPoint(20, 10, 0)));
        group.RefPoint = new GeoPoint(10, 10, 0);
        string file = TempFile(".jww");
        ProjectOf(group).WriteDetachedFileOutput(file, "jww", file, System.Drawing.Color.White);
        BoundingCube read = Assert.Single(Project.ReadFromFile(file).GetActiveModel()).GetBoundingCube();
        // The group's line starts at (10,10), so its box must still start there after the round
        // trip.
        Assert.Equal(10.0, read.Xmin, 6);
        Assert.Equal(10.0, read.Ymin, 6);
    }

    /// <summary>A SAT (version 4.0) cube of edge 10 with planar faces, straight edges and shared coedges.</summary>
    private static string SatCube()
    {
        // The cube's corners 0..3 lie at z = 0 and 4..7 at z = 10. Each face lists four corners so
        // that its first edge and its last corner give the outward normal.
        int[][] corners = { new[] { 0, 0, 0 }, new[] { 10, 0, 0 }, new[] { 10, 10, 0 }, new[] { 0, 10, 0 }, new[] { 0, 0, 10 }, new[] { 10, 0, 10 }, new[] { 10, 10, 10 }, new[] { 0, 10, 10 } };
        int[][] faces = { new[] { 0, 3, 2, 1 }, new[] { 4, 5, 6, 7 }, new[] { 0, 1, 5, 4 }, new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 } };
        string P(int[] c) => string.Join(" ", c);
        // records: 0 body, 1 lump, 2 shell, 3.. faces, loops, surfaces, coedges, then edge/curve pairs, vertices, points
        int face = 3, loop = 9, surface = 15, coedge = 21, edge = 45, vertex = 69, point = 77;
        var edgeOf = new System.Collections.Generic.Dictionary<(int, int), int>();
        var lines = new System.Collections.Generic.List<string> { "body $-1 $1 $-1 $-1 #", "lump $-1 $-1 $2 $0 #", "shell $-1 $-1 $-1 $3 $-1 $1 #" };
        // Faces are chained through their next pointer; the sixth face ends the chain with -1.
        for (int f = 0; f < 6; f++) lines.Add($"face $-1 ${(f < 5 ? face + f + 1 : -1)} ${loop + f} $2 $-1 ${surface + f} forward single #");
        for (int f = 0; f < 6; f++) lines.Add($"loop $-1 $-1 ${coedge + 4 * f} ${face + f} #");
        for (int f = 0; f < 6; f++)
        {
            int[] a = corners[faces[f][0]], b = corners[faces[f][1]], d = corners[faces[f][3]];
            GeoVector u = new GeoVector(b[0] - a[0], b[1] - a[1], b[2] - a[2]), n = u ^ new GeoVector(d[0] - a[0], d[1] - a[1], d[2] - a[2]);
            // u and the second side both have length 10, so the normal has length 100 and u length
            // 10; dividing gives unit vectors. For face 0, u = (0,10,0) and the second side
            // (10,0,0) give the normal (0,0,-1), pointing out of the bottom.
            lines.Add($"plane-surface $-1 {P(a)} {n.x / 100} {n.y / 100} {n.z / 100} {u.x / 10} {u.y / 10} {u.z / 10} forward_v I I I I #");
        }
        for (int f = 0; f < 6; f++)
            for (int i = 0; i < 4; i++)
            {
                // Corners a and b bound this coedge; each unordered pair keys one shared edge,
                // numbered in order of first appearance.
                int a = faces[f][i], b = faces[f][(i + 1) % 4];
                var key = (Math.Min(a, b), Math.Max(a, b));
                if (!edgeOf.ContainsKey(key)) edgeOf[key] = edgeOf.Count;
                // The partner is the one other coedge of the 24 that joins the same two corners;
                // Single throws unless each edge is used by exactly two faces.
                int partner = Enumerable.Range(0, 24).Single(k => k != 4 * f + i && new[] { faces[k / 4][k % 4], faces[k / 4][(k % 4 + 1) % 4] }.OrderBy(x => x).SequenceEqual(new[] { a, b }.OrderBy(x => x)));
                // Next and previous coedges are (i+1)%4 and (i+3)%4 within the face's loop. The
                // sense is forward when the coedge runs from the lower corner number to the
                // higher, the way its edge runs.
                lines.Add($"coedge $-1 ${coedge + 4 * f + (i + 1) % 4} ${coedge + 4 * f + (i + 3) % 4} ${coedge + partner} ${edge + 2 * edgeOf[key]} {(a < b ? "forward" : "reversed")} ${loop + f} $-1 #");
            }
        foreach (var e in edgeOf.OrderBy(e => e.Value))
        {
            int[] a = corners[e.Key.Item1], b = corners[e.Key.Item2];
            int owner = Enumerable.Range(0, 24).First(k => new[] { faces[k / 4][k % 4], faces[k / 4][(k % 4 + 1) % 4] }.OrderBy(x => x).SequenceEqual(new[] { e.Key.Item1, e.Key.Item2 }));
            // Each edge runs from its lower to its higher corner, names the first coedge using it
            // and points to its curve in the record right after it.
            lines.Add($"edge $-1 ${vertex + e.Key.Item1} ${vertex + e.Key.Item2} ${coedge + owner} ${edge + 2 * e.Value + 1} forward #");
            // The straight curve starts at the lower corner with the unit direction (b − a) / 10.
            lines.Add($"straight-curve $-1 {P(a)} {(b[0] - a[0]) / 10} {(b[1] - a[1]) / 10} {(b[2] - a[2]) / 10} I I #");
        }
        // Each vertex points to the first edge that touches it, and to its own point record.
        for (int v = 0; v < 8; v++) lines.Add($"vertex $-1 ${edge + 2 * edgeOf.First(e => e.Key.Item1 == v || e.Key.Item2 == v).Value} ${point + v} #");
        for (int v = 0; v < 8; v++) lines.Add($"point $-1 {P(corners[v])} #");
        // The header gives the record count, and the body text ends with the end-of-data marker.
        return $"400 {lines.Count} 1 0\n@7 CyneVia 4 test @24 Tue Dec 15 00:00:00 2026\n1 1e-06 1e-10\n" + string.Join("\n", lines) + "\nEnd-of-ACIS-data\n";
    }

    [Fact]
    public void SatCubeIsImportedAsClosedSolid()
    {
        string file = TempFile(".sat");
        File.WriteAllText(file, SatCube());
        // The edge-10 cube has volume 1000, which is only reached if the faces close into a solid.
        Assert.Equal(1000.0, ReadBackSolid(file).Volume(1e-6), 6);
    }

    private static double TriangulatedArea(Face face)
    {
        face.GetTriangulation(0.001, out GeoPoint[] p, out _, out int[] index, out _);
        double area = 0;
        // Each triangle adds half the length of the cross product of two of its sides, its area.
        for (int i = 0; i < index.Length; i += 3) area += ((p[index[i + 1]] - p[index[i]]) ^ (p[index[i + 2]] - p[index[i]])).Length / 2;
        return area;
    }

    [Fact]
    public void StepRoundTripOfNurbsFaceKeepsTheSurface()
    {
        GeoPoint[,] grid = new GeoPoint[4, 4];
        // The 4 × 4 grid is spaced 3 apart with heights sin(i)·cos(j), so the surface is curved in
        // both directions.
        for (int i = 0; i < 4; i++) for (int j = 0; j < 4; j++) grid[i, j] = new GeoPoint(3 * i, 3 * j, Math.Sin(i) * Math.Cos(j));
        NurbsSurface surface = new NurbsSurface(grid, 3, 3, false, false);
        surface.GetNaturalBounds(out double u0, out double u1, out double v0, out double v1);
        // Bounding the face by the surface's natural bounds makes it cover the whole surface.
        Face face = Face.MakeFace(surface, new BoundingRect(u0, v0, u1, v1));
        string file = TempFile(".step");
        new ExportStep().WriteToFile(file, ProjectOf(face));
        // A lone face is expected back as a shell holding that single face, with a NURBS surface
        // underneath.
        Face read = Assert.Single(Assert.IsType<Shell>(Assert.Single(Project.ReadFromFile(file).GetActiveModel())).Faces);
        Assert.IsType<NurbsSurface>(read.Surface);
        // Triangulating at 0.001 and comparing areas to six decimals checks that the read surface
        // has the same shape, not only the same type.
        Assert.Equal(TriangulatedArea(face), TriangulatedArea(read), 6);
    }
}
