using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Analysis of a beam in a plane from its beam definition.
/// </summary>
public static class BeamAnalysis2D
{
    /// <remarks>
    /// The beam is cut into spans at its ends and at every support, load and load end; the spans go to
    /// <see cref="BeamEquilibrium"/> along the beam's local x axis (loads along the global axes are turned into it),
    /// and every span is sampled for the diagram. Supports: fixed (x, y, θ), pin (x, y), roller (y), rollerX (x),
    /// guide (x, θ), support (its own flags). Distributed loads act across the beam.
    /// </remarks>
    public static MemberResult Solve(MemberProblem problem, CancellationToken token)
    {
        var beam = problem.Beam!;
        beam.Validate();
        double length = beam.Length, tolerance = length * 1e-9;
        double cos = (beam.End[0] - beam.Start[0]) / length, sin = (beam.End[1] - beam.Start[1]) / length;
        var stations = new List<double> { 0, length };
        foreach (var c in beam.Conditions) { stations.Add(c.Position); if (c.Kind == "distributed") stations.Add(c.End); }
        var x = new List<double>();
        foreach (double v in stations.OrderBy(v => v)) if (x.Count == 0 || v - x[^1] > tolerance) x.Add(v);
        x[^1] = length;
        int Node(double position) => x.FindIndex(v => Math.Abs(v - position) <= tolerance);
        var section = beam.Section;
        var p = new MemberProblem
        {
            Dimension = 2, Material = problem.Material, Points = x.Select(v => new[] { v, 0, 0 }).ToArray(),
            Members = Enumerable.Range(0, x.Count - 1).Select(i => new[] { i, i + 1 }).ToArray(),
            Section = new MemberSection { Area = section?.Area ?? problem.Section.Area, Iz = section == null ? problem.Section.Iz : beam.MajorAxis ? section.I1 : section.I2 },
            DistributedLoads = Enumerable.Range(0, x.Count - 1).Select(i => new MemberDistributedLoad { Member = i }).ToList()
        };
        foreach (var c in beam.Conditions)
        {
            var n = new MemberNodeCondition { Node = Node(c.Position) };
            switch (c.Kind)
            {
                case "fixed": n.FixX = n.FixY = n.FixRZ = true; break;
                case "pin": n.FixX = n.FixY = true; break;
                case "roller": n.FixY = true; break;
                case "rollerX": n.FixX = true; break;
                case "guide": n.FixX = n.FixRZ = true; break;
                case "support": n.FixX = c.FixX; n.FixY = c.FixY; n.FixRZ = c.FixRZ; break;
                case "point":
                    if (c.LoadAxis == BeamLoadAxis.Global) { n.FX = c.X * cos + c.Y * sin; n.FY = -c.X * sin + c.Y * cos; }
                    else { n.FX = c.X; n.FY = c.Y; }
                    break;
                case "moment": n.MZ = c.Moment; break;
                case "distributed":
                    for (int i = Node(c.Position); i < Node(c.End); i++)
                    {
                        double Load(double at) => c.StartLoad + (c.EndLoad - c.StartLoad) * (at - c.Position) / (c.End - c.Position);
                        p.DistributedLoads[i].Start += Load(x[i]); p.DistributedLoads[i].End += Load(x[i + 1]);
                    }
                    continue;
            }
            p.Conditions.Add(n);
        }
        if (!p.Conditions.Any(c => c.FixX || c.FixY || c.FixRZ)) throw new ArgumentException("支点・固定条件を設定してください。");
        var solution = BeamEquilibrium.Solve(p, token);
        var result = solution.Result;
        double ei = p.Material.YoungModulus * p.Section.Iz, ea = p.Material.YoungModulus * p.Section.Area;
        double fiber = section == null ? beam.ManualFiber : section.Fibers(beam.MajorAxis).Select(Math.Abs).Max();
        var diagram = new List<BeamDiagramPoint>();
        for (int i = 0; i < solution.Spans.Length; i++)
        {
            token.ThrowIfCancellationRequested();
            var span = solution.Spans[i]; var c = span.Deflection; double dx = x[i + 1] - x[i];
            // The span's deflection is Σ c[k]·s^k over s = 0..1; its start moment, shear and load terms come back from
            // the coefficients.
            double m0 = c[2] * 2 * ei / (dx * dx), v0 = c[3] * 6 * ei / (dx * dx * dx), a0 = c[4] * 24 * ei / Math.Pow(dx, 4), slope = c[5] * 120 * ei / Math.Pow(dx, 5);
            for (int k = 0; k <= 20; k++)
            {
                double s = k / 20.0, at = s * dx, moment = m0 + v0 * at + a0 * at * at / 2 + slope * at * at * at / 6;
                diagram.Add(new BeamDiagramPoint
                {
                    Dimension = 2, Segment = i, Position = x[i] + at,
                    Deflection = Enumerable.Range(0, 6).Sum(j => c[j] * Math.Pow(s, j)),
                    Rotation = Enumerable.Range(1, 5).Sum(j => j * c[j] * Math.Pow(s, j - 1)) / dx,
                    AxialDisplacement = span.AxialStart + span.AxialForce * at / ea, AxialForce = span.AxialForce,
                    Shear = v0 + a0 * at + slope * at * at / 2, Moment = moment,
                    Stress = span.AxialForce / p.Section.Area + Math.Abs(moment) * fiber / p.Section.Iz
                });
            }
        }
        result.BeamStations = x.ToArray();
        result.Diagram = diagram.ToArray();
        result.Summary = $"最大たわみ {diagram.Max(d => Math.Abs(d.Deflection)):G6} mm　最大曲げモーメント {diagram.Max(d => Math.Abs(d.Moment)):G6} N·mm　{solution.Spans.Length}区間";
        return result;
    }

    /// <summary>The equivalent nodal loads (local x, y, θ at both ends) of a load varying linearly from
    /// <paramref name="start"/> to <paramref name="end"/> on a member of length <paramref name="length"/>.</summary>
    public static double[] EquivalentLoad(double length, double start, double end)
    {
        double l = length;
        double fy1 = l * (7 * start + 3 * end) / 20;
        double fy2 = l * (3 * start + 7 * end) / 20;
        double m1 = l * l * (3 * start + 2 * end) / 60;
        double m2 = -l * l * (2 * start + 3 * end) / 60;
        return new[] { 0.0, fy1, m1, 0.0, fy2, m2 };
    }
}
