using System;
using System.IO;
using System.Linq;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using Xunit;

namespace RalveLin.Tests;

/// <summary>Hand-written DXF files opened as the program opens them (Project.ReadFromFile).</summary>
public class DxfEntityImportTests
{
    private static Project Open(string entities)
    {
        string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".dxf");
        File.WriteAllText(file, "0\nSECTION\n2\nENTITIES\n" + entities.Replace(' ', '\n') + "\n0\nENDSEC\n0\nEOF\n");
        try
        {
            return Project.ReadFromFile(file);
        }
        finally
        {
            File.Delete(file);
        }
    }

    // a SOLID hatch over the square 0..100 with a polyline island 10..30 whose corners lie on the outer square's diagonal:
    // the filled triangles cover the square without the whole island (100² − 20²)
    [Fact]
    public void A_solid_hatch_leaves_its_whole_island_open()
    {
        Hatch hatch = Assert.IsType<Hatch>(Open("0 HATCH 8 0 2 SOLID 70 1 71 0 91 2 92 3 72 0 73 1 93 4 10 0 20 0 10 100 20 0 10 100 20 100 10 0 20 100 97 0"
            + " 92 2 72 0 73 1 93 4 10 10 20 10 10 30 20 10 10 30 20 30 10 10 20 30 97 0 75 0 76 1 98 0").GetActiveModel().Single());
        Face face = Assert.IsType<Face>(Assert.Single(hatch.Decompose()));
        face.GetTriangulation(0.01, out GeoPoint[] points, out _, out int[] indices, out _);
        double area = 0;
        for (int i = 0; i < indices.Length; i += 3) area += ((points[indices[i + 1]] - points[indices[i]]) ^ (points[indices[i + 2]] - points[indices[i]])).Length / 2;
        Assert.Equal(9600, area, 6);
    }

    // an ANSI31 hatch (one pattern line at 45°, offset (−3.5355, 3.5355): 5 apart) over four line edges 0..100 with an
    // island of one full-circle arc edge (r 20 about (50,50)): lines at 45°, 5 apart, none across the round island (an arc goes in as straight pieces, within 0.5 of it)
    [Fact]
    public void A_pattern_hatch_is_drawn_with_its_lines_around_a_round_island()
    {
        Hatch hatch = Assert.IsType<Hatch>(Open("0 HATCH 8 0 2 ANSI31 70 0 71 0 91 2 92 1 93 4 72 1 10 0 20 0 11 100 21 0 72 1 10 100 20 0 11 100 21 100"
            + " 72 1 10 100 20 100 11 0 21 100 72 1 10 0 20 100 11 0 21 0 97 0 92 0 93 1 72 2 10 50 20 50 40 20 50 0 51 360 73 1 97 0"
            + " 75 0 76 1 52 0 41 1 77 0 78 1 53 45 43 0 44 0 45 -3.5355339059 46 3.5355339059 79 0 98 0").GetActiveModel().Single());
        Assert.Equal("ANSI31", Assert.IsType<HatchStyleTripleLines>(hatch.HatchStyle).Name);
        Line[] lines = hatch.Decompose().Cast<Line>().ToArray();
        Assert.NotEmpty(lines);
        Assert.All(lines, l => Assert.Equal(0, Math.Abs((l.EndPoint - l.StartPoint).Normalized * new GeoVector(1, -1, 0)), 6));
        double[] offsets = lines.Select(l => (l.StartPoint - GeoPoint.Origin) * new GeoVector(-1, 1, 0).Normalized).Distinct(new Rounded()).OrderBy(d => d).ToArray();
        Assert.All(offsets.Skip(1).Zip(offsets, (a, b) => a - b), d => Assert.Equal(5, d, 6));
        GeoPoint center = new GeoPoint(50, 50, 0);
        Assert.All(lines, l => Assert.True((l.StartPoint + Math.Max(0, Math.Min(1, (center - l.StartPoint) * (l.EndPoint - l.StartPoint) / (l.Length * l.Length))) * (l.EndPoint - l.StartPoint) | center) >= 19.5));
    }

    // a 3-point angular DIMENSION (70 = 37: vertex (0,0), legs to (100,0) and (50,86.6), arc through (40,30)), an ordinate
    // one of x (70 = 102: origin (0,0), feature (150,20), leader end (150,−30)), a LEADER of three vertices, a SOLID of four
    // corners (its outline 1, 2, 4, 3) and a 3DFACE come in as an angle and a coordinate dimension, a leader, a solid filled
    // area and a plane face
    [Fact]
    public void Angular_and_ordinate_dimensions_leaders_solids_and_3d_faces_come_in()
    {
        IGeoObject[] read = Open("0 DIMENSION 8 0 10 40 20 30 70 37 13 100 23 0 14 50 24 86.6025403784 15 0 25 0"
            + " 0 DIMENSION 8 0 10 0 20 0 70 102 13 150 23 20 14 150 24 -30 0 LEADER 8 0 71 1 76 3 10 250 20 0 10 280 20 40 10 320 20 40"
            + " 0 SOLID 8 0 10 250 20 -80 11 330 21 -80 12 250 22 -40 13 330 23 -40 0 3DFACE 8 0 10 350 20 0 30 0 11 420 21 0 31 0 12 420 22 50 32 0 13 350 23 50 33 0").GetActiveModel().ToArray();
        Assert.Equal(5, read.Length);
        Dimension angle = Assert.IsType<Dimension>(read[0]), ordinate = Assert.IsType<Dimension>(read[1]), leader = Assert.IsType<Dimension>(read[2]);
        Assert.Equal(Dimension.EDimType.DimAngle, angle.DimType);
        Assert.Equal(new GeoPoint(0, 0, 0), angle.GetPoint(0));
        Assert.Contains(angle.Decompose().OfType<Text>(), t => t.TextString == "60°");
        Assert.Equal(Dimension.EDimType.DimCoord, ordinate.DimType);
        Assert.Contains(ordinate.Decompose().OfType<Text>(), t => t.TextString == "150");
        Assert.Equal(Dimension.EDimType.DimLeader, leader.DimType);
        Assert.Equal(new[] { new GeoPoint(250, 0, 0), new GeoPoint(280, 40, 0) }, new[] { leader.GetPoint(0), leader.GetPoint(1) });
        Assert.Equal(new GeoPoint(320, 40, 0), leader.DimLineRef);
        Hatch solid = Assert.IsType<Hatch>(read[3]);
        Assert.IsType<HatchStyleSolid>(solid.HatchStyle);
        Assert.Equal(80 * 40, solid.CompoundShape.Area, 6);
        Face face = Assert.IsType<Face>(read[4]);
        Assert.Equal(70 * 50, face.Area.Area, 6);
    }

    // 2-line angular DIMENSIONs (70 = 34: lines 13-14 (20,0)-(100,0) and 15-10 (10,10)-(50,50), arc through 16) measure the
    // sector of the arc's point at the lines' crossing; one of parallel lines is left out
    [Fact]
    public void Angular_dimensions_of_two_lines_measure_the_sector_of_their_arc_point()
    {
        const string lines = " 13 20 23 0 14 100 24 0 15 10 25 10 10 50 20 50";
        Dimension[] read = Open("0 DIMENSION 8 0 70 34" + lines + " 16 40 26 10 0 DIMENSION 8 0 70 34" + lines + " 16 -40 26 10"
            + " 0 DIMENSION 8 0 70 34 13 0 23 0 14 100 24 0 15 0 25 10 10 100 20 10 16 50 26 5").GetActiveModel().Cast<Dimension>().ToArray();
        Assert.Equal(2, read.Length);
        Assert.All(read, d => Assert.Equal(new GeoPoint(0, 0, 0), d.GetPoint(0)));
        Assert.Equal(new[] { "45°", "135°" }, read.Select(d => d.Decompose().OfType<Text>().Single().TextString));
    }

    private sealed class Rounded : System.Collections.Generic.IEqualityComparer<double>
    {
        public bool Equals(double a, double b) => Math.Abs(a - b) < 1e-6;
        public int GetHashCode(double d) => Math.Round(d, 3).GetHashCode();
    }
}
