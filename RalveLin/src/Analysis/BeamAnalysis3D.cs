using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// Analysis of a beam in space from its beam definition.
/// </summary>
public static class BeamAnalysis3D
{
    /// <remarks>
    /// The beam becomes a 3D frame of the member solver along its axis: spans between its ends, supports, loads and
    /// load ends, each cut into 10 members so the diagram follows the curve of the deflection. Distributed loads act
    /// along Y (global, or the beam's local y) and enter as the equivalent end forces and moments of each member.
    /// Supports: fixed (all six), pin (x, y, z), roller (y, z), rollerX (x), guide (x and the three rotations),
    /// support (its own flags). Internal forces come from the members' end forces, moments positive when sagging.
    /// </remarks>
    public static MemberResult Solve(MemberProblem problem, CancellationToken token)
    {
        var beam = problem.Beam!;
        beam.Validate();
        double length = beam.Length, tolerance = length * 1e-9;
        var basis = Basis(beam);
        var stations = new List<double> { 0, length };
        foreach (var c in beam.Conditions) { stations.Add(c.Position); if (c.Kind == "distributed") stations.Add(c.End); }
        var spans = new List<double>();
        foreach (double v in stations.OrderBy(v => v)) if (spans.Count == 0 || v - spans[^1] > tolerance) spans.Add(v);
        spans[^1] = length;
        var x = new List<double>(); var segment = new List<int>();
        for (int i = 0; i < spans.Count - 1; i++) for (int k = 0; k < 10; k++) { x.Add(spans[i] + (spans[i + 1] - spans[i]) * k / 10); segment.Add(i); }
        x.Add(length); segment.Add(spans.Count - 2);
        int Node(double position) => x.FindIndex(v => Math.Abs(v - position) <= tolerance);
        double[] Global(double a, double b, double c, BeamLoadAxis axis) => axis == BeamLoadAxis.Global ? new[] { a, b, c }
            : Enumerable.Range(0, 3).Select(i => a * basis[0][i] + b * basis[1][i] + c * basis[2][i]).ToArray();
        var section = beam.Section;
        var p = new MemberProblem
        {
            Dimension = 3, Material = problem.Material,
            Points = x.Select(v => Enumerable.Range(0, 3).Select(i => beam.Start[i] + v * basis[0][i]).ToArray()).ToArray(),
            Members = Enumerable.Range(0, x.Count - 1).Select(i => new[] { i, i + 1 }).ToArray(),
            Section = new MemberSection
            {
                Area = section?.Area ?? problem.Section.Area, Iz = section?.I1 ?? problem.Section.Iz, Iy = section?.I2 ?? problem.Section.Iy,
                Torsion = problem.Section.Torsion, RotationDegrees = beam.RotationDegrees
            }
        };
        var loads = x.Select((_, i) => new MemberNodeCondition { Node = i }).ToArray();
        var fixedEnd = new Dictionary<int, double[]>();
        foreach (var c in beam.Conditions)
        {
            var n = new MemberNodeCondition { Node = c.Kind == "distributed" ? 0 : Node(c.Position) };
            switch (c.Kind)
            {
                case "fixed": n.FixX = n.FixY = n.FixZ = n.FixRX = n.FixRY = n.FixRZ = true; break;
                case "pin": n.FixX = n.FixY = n.FixZ = true; break;
                case "roller": n.FixY = n.FixZ = true; break;
                case "rollerX": n.FixX = true; break;
                case "guide": n.FixX = n.FixRX = n.FixRY = n.FixRZ = true; break;
                case "support": n.FixX = c.FixX; n.FixY = c.FixY; n.FixZ = c.FixZ; n.FixRX = c.FixRX; n.FixRY = c.FixRY; n.FixRZ = c.FixRZ; break;
                case "point": { var f = Global(c.X, c.Y, c.Z, c.LoadAxis); loads[n.Node].FX += f[0]; loads[n.Node].FY += f[1]; loads[n.Node].FZ += f[2]; } continue;
                case "moment": { var m = Global(c.MomentX, c.MomentY, c.Moment, c.LoadAxis); loads[n.Node].MX += m[0]; loads[n.Node].MY += m[1]; loads[n.Node].MZ += m[2]; } continue;
                case "distributed":
                    {
                        var d = Global(0, 1, 0, c.LoadAxis);
                        double along = d.Zip(basis[0], (a, b) => a * b).Sum();
                        var across = d.Select((v, i) => v - along * basis[0][i]).ToArray();
                        var turn = MemberSolver.Cross(basis[0], across);
                        for (int i = Node(c.Position); i < Node(c.End); i++)
                        {
                            double Load(double at) => c.StartLoad + (c.EndLoad - c.StartLoad) * (at - c.Position) / (c.End - c.Position);
                            var eq = BeamAnalysis2D.EquivalentLoad(x[i + 1] - x[i], Load(x[i]), Load(x[i + 1]));
                            double l = x[i + 1] - x[i], w1 = Load(x[i]), w2 = Load(x[i + 1]);
                            // The member's own end forces keep these equivalent loads in local axes, to be taken off its
                            // end forces after the solve.
                            if (!fixedEnd.TryGetValue(i, out var own)) fixedEnd[i] = own = new double[12];
                            foreach (var (node, force, moment, axial) in new[] { (i, eq[1], eq[2], l * (2 * w1 + w2) / 6), (i + 1, eq[4], eq[5], l * (w1 + 2 * w2) / 6) })
                            {
                                int o = node == i ? 0 : 6;
                                own[o] += axial * along; own[o + 1] += force * Dot(across, basis[1]); own[o + 2] += force * Dot(across, basis[2]);
                                own[o + 4] += moment * Dot(turn, basis[1]); own[o + 5] += moment * Dot(turn, basis[2]);
                                var f = Enumerable.Range(0, 3).Select(k => force * across[k] + axial * along * basis[0][k]).ToArray();
                                loads[node].FX += f[0]; loads[node].FY += f[1]; loads[node].FZ += f[2];
                                loads[node].MX += moment * turn[0]; loads[node].MY += moment * turn[1]; loads[node].MZ += moment * turn[2];
                            }
                        }
                        continue;
                    }
            }
            p.Conditions.Add(n);
        }
        p.Conditions.AddRange(loads);
        var result = MemberSolver.Solve(p, token);
        foreach (var f in fixedEnd) result.EndForces[f.Key] = result.EndForces[f.Key].Select((v, k) => v - f.Value[k]).ToArray();
        double fiber = section == null ? beam.ManualFiber : section.Fibers(true).Select(Math.Abs).Max();
        double fiberZ = section == null ? beam.ManualFiberZ : section.Fibers(false).Select(Math.Abs).Max();
        double Local(double[] v, int offset, int axis) => v[offset] * basis[axis][0] + v[offset + 1] * basis[axis][1] + v[offset + 2] * basis[axis][2];
        result.Diagram = x.Select((at, i) =>
        {
            // The end forces at a node: the start of the member leaving it, or the end of the last member.
            var e = result.EndForces[Math.Min(i, x.Count - 2)]; bool last = i == x.Count - 1; int o = last ? 6 : 0; double sign = last ? 1 : -1;
            double axial = sign * e[o], torque = sign * e[o + 3], momentY = sign * e[o + 4], moment = sign * e[o + 5];
            var u = result.Displacements[i];
            return new BeamDiagramPoint
            {
                Dimension = 3, Position = at, Segment = segment[i],
                AxialDisplacement = Local(u, 0, 0), Deflection = Local(u, 0, 1), DeflectionZ = Local(u, 0, 2),
                Twist = Local(u, 3, 0), RotationY = Local(u, 3, 1), Rotation = Local(u, 3, 2),
                AxialForce = axial, Shear = -sign * e[o + 1], ShearZ = -sign * e[o + 2], Torque = torque, MomentY = momentY, Moment = moment,
                Stress = Math.Abs(axial) / p.Section.Area + Math.Abs(moment) * fiber / p.Section.Iz + Math.Abs(momentY) * fiberZ / p.Section.Iy
            };
        }).ToArray();
        result.BeamStations = x.ToArray();
        return result;
    }

    /// <summary>The local axes (x along the beam, y, z rotated by the beam's rotation) as three unit vectors.</summary>
    public static double[][] Basis(BeamDefinition2D beam)
    {
        double[] v = new double[3];
        for (int i = 0; i < 3; i++) v[i] = beam.End[i] - beam.Start[i];
        double length = Math.Sqrt(v[0] * v[0] + v[1] * v[1] + v[2] * v[2]);
        if (length < 1e-9) throw new ArgumentException("梁の長さは正の数にしてください。");
        double[] axis = { v[0] / length, v[1] / length, v[2] / length };
        // The helper axis is kept away from the beam axis, as in the member solver.
        double[] helper = Math.Abs(axis[2]) < .9 ? new[] { 0, 0, 1.0 } : new[] { 0, 1.0, 0 };
        double[] y = Cross(helper, axis);
        double norm = Math.Sqrt(y[0] * y[0] + y[1] * y[1] + y[2] * y[2]);
        for (int i = 0; i < 3; i++) y[i] /= norm;
        double[] z = Cross(axis, y);
        double angle = beam.RotationDegrees * Math.PI / 180;
        double[] y2 = new double[3];
        for (int i = 0; i < 3; i++) y2[i] = y[i] * Math.Cos(angle) + z[i] * Math.Sin(angle);
        return new[] { axis, y2, Cross(axis, y2) };
    }

    /// <summary>The loads of a condition as a short text (forces in N, moments in N·mm).</summary>
    public static string ConditionText(BeamCondition2D condition) => condition.Kind switch
    {
        "point" => $"Fx={condition.X:G6}, Fy={condition.Y:G6}, Fz={condition.Z:G6} N",
        "moment" => $"Mx={condition.MomentX:G6}, My={condition.MomentY:G6}, Mz={condition.Moment:G6} N·mm",
        "distributed" => $"{condition.StartLoad:G6} → {condition.EndLoad:G6} N/mm",
        _ => ""
    };

    private static double Dot(double[] a, double[] b) => a[0] * b[0] + a[1] * b[1] + a[2] * b[2];

    private static double[] Cross(double[] a, double[] b) =>
        new[] { a[1] * b[2] - a[2] * b[1], a[2] * b[0] - a[0] * b[2], a[0] * b[1] - a[1] * b[0] };
}
