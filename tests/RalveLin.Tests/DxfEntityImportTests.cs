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

    private sealed class Rounded : System.Collections.Generic.IEqualityComparer<double>
    {
        public bool Equals(double a, double b) => Math.Abs(a - b) < 1e-6;
        public int GetHashCode(double d) => Math.Round(d, 3).GetHashCode();
    }
}
